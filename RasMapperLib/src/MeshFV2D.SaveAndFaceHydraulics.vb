' Writes a completed 2D finite-volume mesh into an HDF5 group as tabular datasets, computes
' terrain profiles along faces, interpolates face area, top width and wetted perimeter from
' elevation tables, and rebuilds x-y velocities at cells and face points from face-normal
' velocities by least squares. SaveMesh runs in a fixed order: it writes plain geometry tables
' first, then builds a bearing-sorted ring of faces around each face point and writes that order
' back into FacePoints. Many tables use an info/values pair, where each info row stores a start
' offset and a count into a values dataset that grows row by row. The velocity routines read
' FaceInvLengths and face normals, which EnsureVelocityComputesReady prepares.
Imports System.Runtime.InteropServices
Imports Utility
Imports Utility.DotNet
Imports System
Imports System.Collections.Generic
Imports Utility.DotNet.Union
Imports Utility.Geometry
Imports Utility.Progress

Imports Utility.Buffers
Imports System.Threading.Tasks

Imports H5Assist
Imports RasMapperLib.CoreUtils

Partial Public Class MeshFV2D
    Inherits Feature

    ''' <summary>
    ''' Progress is reported at fixed checkpoints (5, 30, 55, 63, 80, 100). Nothing is written
    ''' unless IsComplete returns True.
    ''' </summary>
    Public Sub SaveMesh(ByVal hw As H5Writer, ByVal meshName As String, ByVal meshDate As String, Optional prog As ProgressReporter = Nothing)

        Dim sw As Stopwatch = Stopwatch.StartNew

        ' A null reporter is replaced by a lambda that does nothing, so later calls need no null
        ' checks.
        Dim reportProgress As Action(Of Integer) = If(prog Is Nothing, Sub(a As Integer) Return, AddressOf prog.ReportProgress)
        'Cell Faces And Orientation ()

        If Not IsComplete() Then Return

        Dim sMeshGroup As String = MakeMeshGroupName(meshName)
        ' Any group already saved under this name is removed first, so a save replaces the whole
        ' mesh and leaves no datasets from an earlier save.
        If hw.ExistsAsGroup(sMeshGroup) Then hw.Delete(sMeshGroup)
        hw.CreateGroup(sMeshGroup)

        hw.WriteAttribute(Of String)(sMeshGroup, sVersion, VERSION)
        hw.WriteAttribute(Of String)(sMeshGroup, sDataDate, meshDate)
        hw.WriteAttribute(Of Double)(sMeshGroup, "Extents", _extent.MinXMaxXMinYMaxY)
        hw.WriteAttribute(Of Int32)(sMeshGroup, "Cell Maximum Index", _cellMaximumAreaIndex)
        hw.WriteAttribute(Of Single)(sMeshGroup, "Cell Maximum Size", _cellMaximumArea)
        hw.WriteAttribute(Of Single)(sMeshGroup, "Cell Minimum Size", _cellMinimumArea)
        hw.WriteAttribute(Of Single)(sMeshGroup, "Cell Average Size", _cellAverageArea)

        Using brPerimeter As New HDFBufferedWriter(Of Double)(hw, $"{sMeshGroup}/Perimeter", _perimeter.Count, 2, "Points", "X", "Y")
            For idx = 0 To _perimeter.Count - 1
                Dim perimPT As PointM = _perimeter.PointM(idx)
                brPerimeter.AddRow(perimPT.X, perimPT.Y)
            Next
        End Using

        Using brCellCenter As New HDFBufferedWriter(Of Double)(hw, $"{sMeshGroup}/Cells Center Coordinate", _cells.Count, 2, NameOf(Mesh.Cell), "X", "Y")
            For Each aCell In _cells
                brCellCenter.AddRow(aCell.Point.X, aCell.Point.Y)
            Next

        End Using
        reportProgress(5)

        ' Info rows hold (start, count) into the values table, which is created with zero rows and
        ' grows. For example, a cell with 3 faces followed by one with 4 gives info rows (0,3) and
        ' (3,4).
        Using brInfo As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/Cells Face and Orientation Info", _cells.Count, 2, NameOf(Mesh.Cell), "Starting Index", "Count")
            Using brValues As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/Cells Face and Orientation Values", 0, 2, "row", "Face Index", "Orientation")

                For iCell As Integer = 0 To _cells.Count - 1

                    Dim aCell As Mesh.Cell = _cells(iCell)

                    If aCell.Faces IsNot Nothing Then

                        ' RowsWritten is read before this cell's values are added, so it is the
                        ' offset of the first value row for the cell.
                        brInfo.AddRow(brValues.RowsWritten, aCell.Faces.Count)

                        For ii As Integer = 0 To aCell.Faces.Count - 1

                            Dim ifc As Integer = aCell.Faces(ii)
                            Dim face As Mesh.Face = Faces(ifc)

                            ' A cell with a single face always gets orientation -1. Otherwise the
                            ' orientation is 1 when this cell is the face's cellA and -1 when it
                            ' is cellB.
                            If aCell.Faces.Count = 1 Then
                                brValues.AddRow(ifc, -1)
                            ElseIf face.cellA = iCell Then
                                brValues.AddRow(ifc, 1)
                            Else
                                brValues.AddRow(ifc, -1)
                            End If

                        Next
                    End If
                Next

            End Using
        End Using

        reportProgress(30)

        'Cells FacePoint Index ()
        Dim maxFacesPerCell As Integer = 3
        ' The table width is the largest face count of any cell, but never less than 3.
        For Each aCell As Mesh.Cell In _cells
            If aCell.Faces IsNot Nothing AndAlso aCell.Faces.Count > maxFacesPerCell Then
                maxFacesPerCell = aCell.Faces.Count
            End If
        Next

        Using br As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/Cells FacePoint Indexes", _cells.Count, maxFacesPerCell, "Cell", "Face Point Indexes")
            Dim row(maxFacesPerCell - 1) As Integer
            For iCell As Integer = 0 To _cells.Count - 1

                Dim cell As Mesh.Cell = _cells(iCell)
                ' Every row is reset to -1, so slots beyond a cell's face count, and rows for
                ' cells without faces, stay padded with -1.
                RasMapperLib.Utility.Math.ArraySetAll(row, -1)

                If cell.Faces IsNot Nothing Then
                    ' A one-face cell stores both endpoints of its face. Other cells store one
                    ' face point per face, the one GetFPPrev returns for this cell, in the cell's
                    ' face order.
                    If cell.Faces.Count = 1 Then
                        Dim face As Mesh.Face = Faces(cell.Faces(0))
                        row(0) = face.fpA
                        row(1) = face.fpB
                    Else
                        For i As Integer = 0 To cell.Faces.Count - 1
                            Dim fIdx As Integer = cell.Faces(i)
                            Dim face As Mesh.Face = Faces(fIdx)
                            row(i) = face.GetFPPrev(iCell)
                        Next
                    End If
                End If

                br.AddRow(row)

            Next
        End Using
        reportProgress(55)

        'Faces FacePoint Indexes ()
        Using brFpi As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/Faces FacePoint Indexes", Faces.Count, 2, NameOf(Mesh.Face), "Face Point A", "Face Point B")
            Using brCId As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/Faces Cell Indexes", Faces.Count, 2, NameOf(Mesh.Face), "Cell 0", "Cell 1")
                Using brVectlen As New HDFBufferedWriter(Of Single)(hw, $"{sMeshGroup}/Faces NormalUnitVector and Length", Faces.Count, 3, "Face", "X Component", "Y Component", "Face Length")
                    For idx As Integer = 0 To Faces.Count - 1
                        Dim face As Mesh.Face = Faces(idx)
                        brFpi.AddRow(face.fpA, face.fpB)
                        brCId.AddRow(face.cellA, face.cellB)
                        Dim seg As SegmentM = FaceSegment(idx)
                        Dim ftov As PointM = seg.PerpendicularUnitVector
                        ' The perpendicular unit vector is negated before writing. It is stored as
                        ' Single along with the face length.
                        brVectlen.AddRow(CType(-ftov.X, Single), CType(-ftov.Y, Single), seg.Length)
                    Next
                End Using
            End Using
        End Using

        reportProgress(63)

        'Faces Perimeter Info And Values ()
        Using brInfo As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/Faces Perimeter Info", Faces.Count, 2, NameOf(Mesh.Face), "Start Index", "Count")
            Using brVals As New HDFBufferedWriter(Of Double)(hw, $"{sMeshGroup}/Faces Perimeter Values", 0, 2, "row", "X", "Y")

                For iFace As Integer = 0 To Faces.Count - 1
                    Dim face As Mesh.Face = Faces(iFace)

                    ' A face with no internal points still gets an info row, with count 0 at the
                    ' current offset, so info rows stay aligned with face indexes.
                    If face.InternalPoints Is Nothing OrElse face.InternalPoints.Count = 0 Then
                        brInfo.AddRow(brVals.RowsWritten, 0)                  'This happens if some elevation settings resulted in a face having no profile data
                    Else

                        brInfo.AddRow(brVals.RowsWritten, face.InternalPoints.Count)

                        For i As Integer = 0 To face.InternalPoints.Count - 1
                            brVals.AddRow(face.InternalPoints(i).X, face.InternalPoints(i).Y)
                        Next
                    End If

                Next
            End Using
        End Using

        'FacePoints Coordinate ()
        Using br As New HDFBufferedWriter(Of Double)(hw, $"{sMeshGroup}/FacePoints Coordinate", FacePoints.Count, 2, "Face Point", "X", "Y")
            For Each fp In FacePoints
                br.AddRow(fp.Point.X, fp.Point.Y)
            Next
        End Using
        reportProgress(80)

        'FacePoints Cell Info And Values 
        Using brInfo As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/FacePoints Cell Info", FacePoints.Count, 2, "Face Point", "Starting Index", "Count")
            Using brVals As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/FacePoints Cell Index Values", 0, 1, "row", "Cell Index")

                For ifp As Integer = 0 To FacePoints.Count - 1
                    Dim fp As Mesh.FacePoint = FacePoints(ifp)

                    ' The same per-face-point cell lists are fetched again further on for the
                    ' face-orientation table.
                    Dim cells As List(Of Integer) = GetCellsAroundFacepoint(ifp)
                    brInfo.AddRow(brVals.RowsWritten, cells.Count)

                    For i As Integer = 0 To cells.Count - 1
                        Dim ic As Integer = cells(i)
                        brVals.AddRow(ic)
                    Next
                Next
            End Using
        End Using

        'FacePoints Is Perimeter ()
        Using br As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/FacePoints Is Perimeter", FacePoints.Count, 1, "Face Point", "Is On Perimeter")
            For ifp As Integer = 0 To FacePoints.Count - 1
                ' Perimeter face points are stored as -1 and others as 0.
                br.AddRow(If(FacePointIsPerimeter(ifp), -1, 0))
            Next
        End Using

        'Face Point Faces and Orientations
        Dim fp_ordered_faces(FacePoints.Count - 1) As List(Of Mesh.FaceAroundFacePoint)
        ' Each face is registered at both endpoints. At fpA it gets orientation -1 with the
        ' bearing of the face segment, and at fpB it gets 1 with the bearing of the reversed
        ' segment, so each entry's bearing points away from the face point it is listed under.
        For iFace As Integer = 0 To Faces.Count - 1
            Dim f As Mesh.Face = Faces(iFace)
            Dim fpA As Integer = f.fpA
            Dim fpB As Integer = f.fpB

            If fp_ordered_faces(fpA) Is Nothing Then fp_ordered_faces(fpA) = New List(Of Mesh.FaceAroundFacePoint)
            If fp_ordered_faces(fpB) Is Nothing Then fp_ordered_faces(fpB) = New List(Of Mesh.FaceAroundFacePoint)

            fp_ordered_faces(fpA).Add(New Mesh.FaceAroundFacePoint(iFace, -1, FaceSegment(iFace).Bearing, FaceIsPerimeter(iFace)))
            fp_ordered_faces(fpB).Add(New Mesh.FaceAroundFacePoint(iFace, 1, FaceSegmentReversed(iFace).Bearing, FaceIsPerimeter(iFace)))

        Next

        For iFP As Integer = 0 To FacePoints.Count - 1
            ' Every face point must be the endpoint of at least one face, or its list stays
            ' Nothing here. Sorting by bearing puts the faces into angular order around the point.
            fp_ordered_faces(iFP).Sort(AddressOf Mesh.FaceAroundFacePoint.CompareBearings)

            'Move perimeters to the front
            Dim nPerimFaces As Integer = 0
            For Each fp In fp_ordered_faces(iFP)
                If fp.isPerimeter Then nPerimFaces += 1
            Next

            ' Only face points with exactly two perimeter faces are reordered here.
            If nPerimFaces = 2 Then
                ' With just two faces, the face that is currently first in the face point's own
                ' Faces array is kept in front, swapping the pair if needed.
                If fp_ordered_faces(iFP).Count = 2 Then
                    Dim idx As Integer = FacePoints(iFP).Faces(0)
                    If fp_ordered_faces(iFP)(0).faceIndex <> idx Then
                        Dim temp As Mesh.FaceAroundFacePoint = fp_ordered_faces(iFP)(0)
                        fp_ordered_faces(iFP)(0) = fp_ordered_faces(iFP)(1)
                        fp_ordered_faces(iFP)(1) = temp

                    End If
                Else
                    Dim ii As Integer = 0
                    Dim nn As Integer = fp_ordered_faces(iFP).Count

                    ' Rotating the list keeps the cyclic bearing order while bringing the
                    ' perimeter faces to both ends. For example, [I, P, P, I] becomes [P, P, I, I]
                    ' and then [P, I, I, P] after two rotations. The ii = nn guard stops the loop
                    ' after a full turn.
                    Do Until (fp_ordered_faces(iFP).First.isPerimeter AndAlso
                              fp_ordered_faces(iFP).Last.isPerimeter) Or
                            ii = nn
                        fp_ordered_faces(iFP).Add(fp_ordered_faces(iFP).First)
                        fp_ordered_faces(iFP).RemoveAt(0)
                        ii += 1
                    Loop
                End If

            End If
        Next

        'FacePoints Face and Orientation Info And Values ()
        Using brInfo As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/FacePoints Face and Orientation Info", FacePoints.Count, 2, "Face Point", "Start Index", "Count")
            ' The info count is the size of the ordered face list, while value rows are added per
            ' cell around the face point.
            Using brVals As New HDFBufferedWriter(Of Integer)(hw, $"{sMeshGroup}/FacePoints Face and Orientation Values", 0, 2, "row", "Face Index", "Orientation: '1' means face points toward this facepoint, '-1' means face points away from this facepoint")
                For ifp As Integer = 0 To FacePoints.Count - 1
                    Dim perArray As List(Of Mesh.FaceAroundFacePoint) = fp_ordered_faces(ifp)
                    brInfo.AddRow(brVals.RowsWritten, perArray.Count)

                    Dim cellsAroundFP As List(Of Integer) = GetCellsAroundFacepoint(ifp)

                    For Each icell As Integer In cellsAroundFP
                        ' For each surrounding cell, the face counterclockwise of that cell is
                        ' written. A result of -1 ends the list for this face point.
                        Dim fccw As Integer = FaceCCWOfCell(ifp, icell)
                        If fccw = -1 Then Exit For
                        ' The orientation is taken from that face's entry in the sorted list, so
                        ' it follows the toward/away rule in the column label.
                        Dim fpv As Integer = fp_ordered_faces(ifp).IndexOf(Function(x) x.faceIndex = fccw)
                        brVals.AddRow(fccw, perArray(fpv).faceOrientation)


                    Next

                    ' The sorted, perimeter-rotated face order is written back into FacePoints.
                    ' After a save, each face point's Faces array follows this order.
                    Dim fp As Mesh.FacePoint = FacePoints(ifp)
                    fp.Faces = New Integer(perArray.Count - 1) {}
                    For j As Integer = 0 To perArray.Count - 1
                        fp.Faces(j) = perArray(j).faceIndex
                    Next
                    FacePoints(ifp) = fp
                    perArray = Nothing
                Next
            End Using
        End Using


        reportProgress(100)
        sw.Stop()
    End Sub

    ''' <summary>
    ''' For example, a mesh named "Area1" gives "Geometry/2D Flow Areas/Area1". SaveMesh uses this
    ''' path as its root group.
    ''' </summary>
    Shared Function MakeMeshGroupName(ByVal meshname As String) As String
        Return "Geometry/2D Flow Areas/" & meshname
    End Function

    ''' <summary>
    ''' Runs the batch routine with a one-element index array and returns its first profile.
    ''' </summary>
    Public Function GetSingleFaceProfile(terrain As TerrainLayer, faceIdx As Integer, faceProfileFilterTol As Single) As Profile
        Return ComputeFaceProfiles({faceIdx}, terrain, faceProfileFilterTol).First
    End Function

    Public Function ComputeFaceProfiles(terrain As TerrainLayer, faceProfileFilterTol As Single, Optional reportProgress As Action(Of Integer) = Nothing) As Profile()
        ' Profiles every face, in face-index order.
        Return ComputeFaceProfiles(Enumerable.Range(0, Faces.Count).ToArray, terrain, faceProfileFilterTol, reportProgress)
    End Function

    ''' <summary>
    ''' The result comes from terrain.ComputeProfiles over one polyline per requested face, in the
    ''' order of faceIndexes.
    ''' </summary>
    Public Function ComputeFaceProfiles(faceIndexes As Integer(), terrain As TerrainLayer, faceProfileFilterTol As Single, Optional reportProgress As Action(Of Integer) = Nothing) As Profile()

        If reportProgress Is Nothing Then reportProgress = Sub(a As Integer) Return
        ' Progress is split in halves: geometry maps 0–100 onto 0–50 and terrain maps 0–100 onto
        ' 50–100. For example, terrain progress 40 is reported as 70.
        Dim reportGeomProgress As Action(Of Integer) = New Action(Of Integer)(Sub(a) reportProgress(CInt(a / 2)))
        Dim reportTerrainProgress As Action(Of Integer) = New Action(Of Integer)(Sub(a) reportProgress(50 + CInt(a / 2)))

        'Get a polyline for each face
        Dim faceLines As New List(Of Polyline)(faceIndexes.Length)

        Dim nProgMod As Integer = RasMapperLib.Utility.Math.ProgressMod(faceIndexes.Count)
        For i = 0 To faceIndexes.Count - 1
            ' ProgressMod throttles reporting so that only every nProgMod-th face triggers a
            ' callback.
            If i Mod nProgMod = 0 Then reportGeomProgress(CInt(100 * i / faceIndexes.Count))
            Dim fi As Integer = faceIndexes(i)
            faceLines.Add(FacePolyline(fi))          'build the face polyline
        Next
        reportGeomProgress(100)                                            'finished the geometry

        Return terrain.ComputeProfiles(faceLines, faceProfileFilterTol, reportTerrainProgress)

    End Function

    Public Function ComputeAllFaceProfiles(terrain As TerrainLayer, faceProfileFilterTol As Single, Optional reportProgress As Action(Of Single) = Nothing) As Profile()
        ComputeFaceSpatialIndex()

        Throw New NotImplementedException

    End Function

    ''' <summary>
    ''' Returns DefaultMannN when the group has no attribute list or no "Manning's n" attribute.
    ''' Otherwise it returns the stored value.
    ''' </summary>
    Public Shared Function ManningsN(hr As H5Reader, d2FlowNameGroup As String) As Single
        Dim n As Single = DefaultMannN
        Dim lAtts As List(Of String) = hr.GetAttributeNames(d2FlowNameGroup)
        If lAtts IsNot Nothing AndAlso lAtts.Contains("Manning's n") Then
            hr.ReadAttributeScalar(d2FlowNameGroup, "Manning's n", n)
        End If
        Return n
    End Function


    ''' <summary>
    ''' Each table point pairs X as area with Y as water surface elevation, in rising elevation. The
    ''' first point at or above ws chooses the segment, the inverse slope there becomes the top
    ''' width, and area is extended linearly from the lower point. For example, from (0, 10) to (20,
    ''' 12) with InverseSlope(1) = 10 and ws = 11, the area is 0 + 10 * 1 = 10.
    ''' </summary>
    Public Sub ComputeFaceAreaAndTopWidth(ws As Single,
                                          faceLength As Single,
                                          areaTable As Point2DCollection,
                                          ByRef area As Single,
                                          ByRef topWidth As Single)

        ' A ws below the first elevation still takes segment 1 and extrapolates downward with a
        ' negative depth. Tables with fewer than two points skip the loop.
        For i As Integer = 1 To areaTable.Count - 1
            Dim pti As Point2D = areaTable(i)            'p(i) is based on a specific water surface

            If pti.Y >= ws Then
                'the WS is between p(i-1) and p(i), 
                'we know the inv slope between pti and p(i-1) and the wse and area at p(i-1), 
                'so compute water area;  can do inverse linear interpolation given x (wse) to compute y 

                topWidth = areaTable.InverseSlope(i)
                area = areaTable(i - 1).X + topWidth * (ws - areaTable(i - 1).Y)
                Return
            End If
        Next

        'Must be above highest point on the area curve
        topWidth = faceLength
        ' Above the table, the face is treated as a vertical-walled section as wide as the face,
        ' so area grows by faceLength per unit of rise.
        area = areaTable.Last.X + topWidth * (ws - areaTable.Last.Y)
    End Sub

    ''' <summary>
    ''' Interpolates the perimeter (X) linearly in elevation (Y) on the first segment whose upper
    ''' point reaches ws. For example, between (5, 10) and (9, 12) with ws = 11, elevMix = 0.5 and
    ''' the result is 7. Above the table, the last perimeter is returned unchanged.
    ''' </summary>
    Public Function ComputeFacePerimeter(ws As Single, perimeterTable As Point2DCollection) As Single
        For i As Integer = 1 To perimeterTable.Count - 1
            Dim pti As Point2D = perimeterTable(i)            'p(i) is based on a specific water surface

            If pti.Y >= ws Then
                'the WS is between p(i-1) and p(i), 
                'do linear interpolation on elev between p(i-1) and p(i) to calc perimeter length at ws
                Dim elevMix As Single = (ws - perimeterTable(i - 1).Y) / ((pti.Y - perimeterTable(i - 1).Y))
                Return perimeterTable(i - 1).X * (1.0F - elevMix) + pti.X * elevMix
            End If
        Next

        'Must be above highest point on the area curve
        Return perimeterTable.Last.X
    End Function

    ''' <summary>
    ''' Computed lazily only once. Later changes to faces do not refresh the array while it exists,
    ''' and a zero-length face gives an infinite Single.
    ''' </summary>
    Public Sub EnsureFaceInvLengths()
        If FaceInvLengths Is Nothing Then
            ReDim FaceInvLengths(Faces.Count - 1)
            For i As Integer = 0 To Faces.Count - 1
                FaceInvLengths(i) = 1.0F / CSng(FacePolyline(i).Length)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Builds the least squares coefficients from the unweighted normals of every face of the cell.
    ''' It is rebuilt on every call and not cached.
    ''' </summary>
    Private Function GetCellVelocityCoef(cidx As Integer) As Mesh.FaceVelocityCoef
        Dim velCoef As New Mesh.FaceVelocityCoef

        For Each f As Integer In _cells(cidx).Faces
            velCoef.AddFaceNormal(FaceNormal(f))
        Next
        velCoef.Complete()
        Return velCoef
    End Function

    Public Sub EnsureVelocityComputesReady()
        EnsureFaceVelocityParameters()
    End Sub

    ''' <summary>
    ''' perpendicularFaceVelocities is indexed by global face index. Each face's velocity is
    ''' projected onto its unit normal, and the summed projections are turned into x and y through
    ''' the symmetric 2x2 coefficients that velCoef.Complete prepares.
    ''' </summary>
    Public Function ComputeCellValue_FacePerpLeastSquares(c As Integer, perpendicularFaceVelocities As Single()) As ParticleTracking.Vector2D
        Dim velCoef As Mesh.FaceVelocityCoef = GetCellVelocityCoef(c)

        Dim sumPx As Single = 0.0F
        Dim sumPy As Single = 0.0F

        For Each f As Integer In _cells(c).Faces
            Dim nvec As ParticleTracking.Vector2D = FaceNormal(f)
            Dim v As Single = perpendicularFaceVelocities(f)
            sumPx += nvec.X * v
            sumPy += nvec.Y * v
        Next

        Dim vx As Single = velCoef.A22 * sumPx - velCoef.A12 * sumPy
        Dim vy As Single = velCoef.A11 * sumPy - velCoef.A12 * sumPx

        Return New ParticleTracking.Vector2D(vx, vy)

    End Function

    ''' <summary>
    ''' Fits a plane (a PlanarRegressionZ built with the cell center) through one value per face at
    ''' the location FaceLocations gives for that face index, and returns the fitted Z.
    ''' </summary>
    Public Function ComputeCellValue_FacePlanarZ(ByVal c As Integer, ByVal faceValues As Single(), FaceLocations As Func(Of Integer, Point2Double)) As Single

        Dim cel As Mesh.Cell = _cells(c)

        Dim prob As New PlanarRegressionZ(cel.Point)
        For i As Integer = 0 To cel.Faces.Count - 1
            Dim fidx As Integer = cel.Faces(i)
            Dim v As Single = faceValues(fidx)
            prob.Add(FaceLocations(fidx), v)
        Next

        Return prob.SolveZ()       'This seems like the best, computes velocities that reverse across cell well

    End Function

    ''' <summary>
    ''' Same solve as ComputeCellValue_FacePerpLeastSquares, but localFaceVelocities is indexed by
    ''' the face's position in the cell's face list, not by global face index.
    ''' </summary>
    Public Function ComputeCellValue_FacePerpLeastSquares_Local(c As Integer, localFaceVelocities As Single()) As ParticleTracking.Vector2D
        Dim velCoef As Mesh.FaceVelocityCoef = GetCellVelocityCoef(c)

        Dim sumPx As Single = 0.0F
        Dim sumPy As Single = 0.0F
        Dim cel As Mesh.Cell = _cells(c)

        For fidx As Integer = 0 To cel.Faces.Count - 1
            Dim faceIdx As Integer = cel.Faces(fidx)
            Dim nvec As ParticleTracking.Vector2D = FaceNormal(faceIdx)
            Dim v As Single = localFaceVelocities(fidx)
            sumPx += nvec.X * v
            sumPy += nvec.Y * v
        Next

        Dim vx As Single = velCoef.A22 * sumPx - velCoef.A12 * sumPy
        Dim vy As Single = velCoef.A11 * sumPy - velCoef.A12 * sumPx

        Return New ParticleTracking.Vector2D(vx, vy)
    End Function

    ''' <summary>
    ''' faceVelocities is keyed by global face index and must contain every face of the cell. The
    ''' time-step count comes from its first entry, so all arrays must be at least that long, and an
    ''' empty dictionary cannot be used.
    ''' </summary>
    Public Function ComputeCellVelocityTimeSeries(cIdx As Integer, faceVelocities As Dictionary(Of Integer, Single())) As ParticleTracking.Vector2D()

        Dim fv0 As Single() = faceVelocities.ElementAt(0).Value
        Dim nTime As Integer = fv0.Length
        Dim vels(nTime - 1) As ParticleTracking.Vector2D

        ' The coefficients depend only on geometry, so they are built once and reused for every
        ' time step.
        Dim velCoef As Mesh.FaceVelocityCoef = GetCellVelocityCoef(cIdx)

        Dim sumPx, sumPy As Single
        Dim vel As ParticleTracking.Vector2D

        For iTime As Integer = 0 To nTime - 1
            sumPx = 0.0F : sumPy = 0.0F
            For Each f As Integer In _cells(cIdx).Faces
                Dim nvec As ParticleTracking.Vector2D = FaceNormal(f)
                Dim v As Single = faceVelocities(f)(iTime)
                sumPx += nvec.X * v
                sumPy += nvec.Y * v
            Next

            vel = New ParticleTracking.Vector2D()
            vel.X = velCoef.A22 * sumPx - velCoef.A12 * sumPy
            vel.Y = velCoef.A11 * sumPy - velCoef.A12 * sumPx
            vels(iTime) = vel
        Next


        Return vels

    End Function

    ''' <summary>
    ''' Returns the largest absolute face value. Because abs values are never below zero, any face
    ''' replaces the -9999 start. A cell with an empty face list returns -9999.
    ''' </summary>
    Public Function ComputeCellValueFromFaces(c As Integer, faceValues As Single()) As Single
        Dim v As Single = -9999.0F
        For Each f As Integer In _cells(c).Faces
            v = System.Math.Max(v, System.Math.Abs(faceValues(f)))
        Next
        Return v
    End Function

    ''' <summary>
    ''' Fills the inverse lengths and face normals that the weighted face point velocity code reads.
    ''' </summary>
    Private Sub EnsureFaceVelocityParameters()
        EnsureFaceInvLengths()
        EnsureFaceNormals()
    End Sub

    ''' <summary>
    ''' For each face point, this sums the normal outer products weighted by inverse face length and
    ''' stores the closed-form inverse of the 2x2 matrix. The denominator is the determinant, which
    ''' is zero when all faces at a point are parallel and then gives infinite or NaN coefficients.
    ''' The work is split into ranges by SmartFor.
    ''' </summary>
    Private Sub ComputeFacePointVelocityCoefficients_Weighted()
        Dim FacePointToFaceVelocityCoefs(FacePoints.Count - 1) As Mesh.FaceVelocityCoef

        RasMapperLib.Utility.Parallel.SmartFor(FacePoints.Count, Sub(fpS As Integer, fpF As Integer)
                                                                      For fp As Integer = fpS To fpF

                                                                          Dim fcount As Integer = FacePoints(fp).Faces.Count
                                                                          Dim sumP11 As Single = 0.0F
                                                                          Dim sumP12 As Single = 0.0F
                                                                          Dim sumP22 As Single = 0.0F

                                                                          For i As Integer = 0 To fcount - 1
                                                                              Dim ifc As Integer = FacePoints(fp).Faces(i)
                                                                              Dim fvn As ParticleTracking.Vector2D = FaceNormal(ifc)
                                                                              sumP11 += fvn.X * fvn.X * FaceInvLengths(ifc)
                                                                              sumP12 += fvn.X * fvn.Y * FaceInvLengths(ifc)
                                                                              sumP22 += fvn.Y * fvn.Y * FaceInvLengths(ifc)
                                                                          Next

                                                                          Dim fpfvc As Mesh.FaceVelocityCoef
                                                                          fpfvc.A11 = sumP22 / (sumP11 * sumP22 - sumP12 * sumP12)
                                                                          fpfvc.A12 = -sumP12 / (sumP11 * sumP22 - sumP12 * sumP12)
                                                                          fpfvc.A22 = sumP11 / (sumP11 * sumP22 - sumP12 * sumP12)
                                                                          FacePointToFaceVelocityCoefs(fp) = fpfvc
                                                                      Next
                                                                  End Sub, 4000)
    End Sub

    ''' <summary>
    ''' Returns one x-y velocity per face around the face point, in the local face order.
    ''' FaceInvLengths must already be filled, for example by EnsureVelocityComputesReady.
    ''' </summary>
    Private Function ComputeFacePointVelocity_FacePerpLeastSquares_Weighted(fp As Integer,
                                                                            perpendicularFaceVelocities As Single(),
                                                                            faceWSs() As Mesh.FaceValues) As Mesh.FacePointVels


        'Use faces connected to this face point to compute velocities in the opposing cells
        Dim facepointObj As Mesh.FacePoint = FacePoints(fp)
        ' Every slot starts as a zero vector, which is what a fully dry face point returns.
        Dim vels As ParticleTracking.Vector2D() = Enumerable.Range(0, facepointObj.Faces.Count).Select(Function(i) New ParticleTracking.Vector2D()).ToArray()

        'Verify that there's at least one face passes the WSE test
        Dim all_dry As Boolean = True

        For i As Integer = 0 To facepointObj.Faces.Count - 1
            Dim ifc As Integer = facepointObj.Faces(i)
            ' A face counts as wet when either side's value differs from -9999.
            If Not faceWSs(ifc).ValueA = -9999.0F Then
                all_dry = False : Exit For
            End If
            If Not faceWSs(ifc).ValueB = -9999.0F Then
                all_dry = False : Exit For
            End If
        Next

        If all_dry Then
            'Nobody passes WSE test, all faces are dry
            Return New Mesh.FacePointVels(vels)
        End If

        For i As Integer = 0 To facepointObj.Faces.Count - 1
            Dim velCoef As New Mesh.FaceVelocityCoef
            Dim sumPx As Single = 0.0F
            Dim sumPy As Single = 0.0F

            Dim vArcCCW, vArcCW As Integer
            ' The hydraulically connected arc for local face i is given as local indexes, which
            ' are walked counterclockwise from vArcCCW.
            GetHydraulicallyConnectedArc(fp, i, faceWSs, vArcCCW, vArcCW)

            Dim ifc As Integer = vArcCCW
            ' The loop body runs before the test, so the start face is always counted, even when
            ' it equals the end. Each face is weighted by its inverse length, so shorter faces
            ' count more in both the sums and the normal matrix.
            Do
                'Sum the contributions from all faces around this facepoint. Do this for the case of inverted topography
                'For other mesh interpolations (ex: pyramid), would need to use different logic and loop over all faces here
                Dim ifcG As Integer = facepointObj.Faces(ifc)
                Dim fnorm As ParticleTracking.Vector2D = FaceNormal(ifcG)
                Dim v As Single = perpendicularFaceVelocities(ifcG)
                sumPx += fnorm.X * v * FaceInvLengths(ifcG)
                sumPy += fnorm.Y * v * FaceInvLengths(ifcG)
                velCoef.AddWeightedFaceNormal(fnorm, FaceInvLengths(ifcG))
                ifc = facepointObj.CCWFaceByLocalIndex(ifc)
            Loop Until ifc = vArcCW 'Continue if facepoint around the other side of shallow cell is inundated

            ' The global index of the clockwise end face. It is added only when that face is not
            ' hydraulically connected, so a connected end is never counted.
            Dim vArcCWG As Integer = facepointObj.Faces(vArcCW)
            If Not faceWSs(vArcCWG).IsHydraulicallyConnected Then
                Dim fnorm As ParticleTracking.Vector2D = FaceNormal(vArcCWG)
                Dim v As Single = perpendicularFaceVelocities(vArcCWG)
                sumPx += fnorm.X * v * FaceInvLengths(vArcCWG)
                sumPy += fnorm.Y * v * FaceInvLengths(vArcCWG)
                velCoef.AddWeightedFaceNormal(fnorm, FaceInvLengths(vArcCWG))
            End If

            velCoef.Complete()

            'Velocities transformed from perpendicular face velocities to x-y velocities. 
            'The calculation uses the inverse of the Jacobian of the least squares problem

            Dim vel As New ParticleTracking.Vector2D
            vel.X = velCoef.A22 * sumPx - velCoef.A12 * sumPy
            vel.Y = velCoef.A11 * sumPy - velCoef.A12 * sumPx
            vels(i) = vel
        Next

        Return New Mesh.FacePointVels(vels)
    End Function


End Class
