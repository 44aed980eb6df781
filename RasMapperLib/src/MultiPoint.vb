' Holds an unordered point set and answers extent, hit-test, selection and drawing requests for
' it. The points sit in one list; after every replacement of that list, PointDataChanged
' recomputes the cached indexes of the extreme X, Y, Z and M points, and the extent properties
' read coordinates back through those indexes. A spatial index is built lazily by
' EnsureSpatialIndex: a quad tree while UsingQuadTree is True, otherwise a grid SpatialIndex.
' Queries and plots scan linearly below SpatialIndexMinPointCount points and use the index above
' it. Quad tree plotting can replace dense bins with hatched polygons clipped to a perimeter, and
' it caches bin polygons and neighbour lists between draws.
Imports Geospatial.DataStructures
Imports Geospatial.VectorFeatures
Imports Geospatial.Vectors
Imports System.Drawing
Imports Utility
Imports RasMapperLib.Utilities
Imports RasMapperLib.EditLayers

''' <summary>
''' A non-editable set of points (not necessarily ordered in any way), which
''' are stored using buffers.
''' </summary>
Public Class MultiPoint
    Inherits Feature
    Implements IPoints, IEnumerable(Of PointM)

#Region " Members "

#Region " Null Points "
    ''' <summary>
    ''' One shared empty instance, created once with no points. NullPoints hands out this same
    ''' object on every call, so callers share it.
    ''' </summary>
    Private Shared _nullPoints As MultiPoint = New MultiPoint(New PointMs)
    Public Shared Function NullPoints() As MultiPoint
        Return _nullPoints
    End Function
#End Region

#Region " Core Data "
    ''' <summary>
    ''' Backing store for all members. The constructors put a fixed-size PointM array here; the
    ''' insert and delete methods replace it with growable lists. Any code that swaps this reference
    ''' has to call PointDataChanged afterward so the cached extreme indexes match the new contents.
    ''' </summary>
    Protected _pointM As IList(Of PointM)

    ''' <summary>
    ''' These eight fields are positions in _pointM, not coordinate values. They point at the points
    ''' that hold each extreme, and they are filled by PointMs.MaxMinIndexes. A negative value is
    ''' read as undefined: HasZ and HasM test against -1, ComputeExtent checks for -1, and the X/Y
    ''' getters return NaN for any value below zero.
    ''' </summary>
    Protected _maxX As Integer
    Protected _minX As Integer
    Protected _maxY As Integer
    Protected _minY As Integer
    Protected _maxZ As Integer
    Protected _minZ As Integer
    Protected _maxM As Integer
    Protected _minM As Integer
#End Region

#Region " Spatial Index "
    ''' <summary>
    ''' Grid index, used only when UsingQuadTree is False. It stays Nothing until EnsureSpatialIndex
    ''' builds it, and PointDataChanged drops it in that mode.
    ''' </summary>
    Protected _pointSpatialIndex As SpatialIndex(Of Integer) = Nothing
    ''' <summary>
    ''' Plot options offered through GetAvailablePlotOptions. Their name constants are the keys that
    ''' PlotWithSpatialIndex looks up in the PlotOptionCollection.
    ''' </summary>
    Private Shared ReadOnly _poDisplayQuadTreeBoundaryBins As PlotOption = New PlotOption(sDisplayQuadTreeBins, "", True)
    Public Const sDisplayQuadTreeBins As String = "Display Quad Tree Bins"

    Private Shared ReadOnly _poDisplayDensePointsAsHatched As PlotOption = New PlotOption(sDisplayDensePointsAsHatched, "", True)
    Public Const sDisplayDensePointsAsHatched As String = "Display Dense Points as Hatched"

    ''' <summary>
    ''' Threshold applied to CalculateBinDensity. Density is point count times cell area over bin
    ''' area. Example: 100 points, cell size 1 and a bin area of 1600 give 100*1*1/1600 = 0.0625,
    ''' which is at least 0.05, so that bin is hatched instead of drawing its points.
    ''' </summary>
    Private Const DensityToDrawAsCrossHatch As Double = 0.05

    ''' <summary>
    ''' Always True here, so the quad tree path is taken unless a derived class overrides this.
    ''' Every index-using method branches on this value.
    ''' </summary>
    Public Overridable ReadOnly Property UsingQuadTree() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region " Parameters "
    ''' <summary>
    ''' Point count at which Intersects, SelectPoints and the plot methods stop scanning linearly
    ''' and use the spatial index instead.
    ''' </summary>
    Public Const SpatialIndexMinPointCount As Integer = 1000 '/// a random guess of a minimum number of points to use spatial index.
#End Region

#End Region

#Region " Constructors "
    ''' <summary>
    ''' Leaves _pointM unset. A derived class using this constructor has to assign the buffer, for
    ''' example through OverrideBuffersAndReinitialize, before any member reads it.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Copies the points into a new array sized to the input. An empty PointMs gives an empty
    ''' array, because points(-1) declares zero elements.
    ''' </summary>
    Public Sub New(pointMs As PointMs)
        Dim points(pointMs.Count - 1) As PointM
        _pointM = points

        pointMs.CopyTo(CType(_pointM, PointM()))

        PointDataChanged()
    End Sub

    ''' <summary>
    ''' Copies element by element into a new array, so adding to or removing from ptms afterward
    ''' does not change this instance.
    ''' </summary>
    Public Sub New(ptms As IList(Of PointM))
        Dim points(ptms.Count - 1) As PointM
        _pointM = points

        For i As Integer = 0 To ptms.Count - 1
            points(i) = ptms(i)
        Next

        PointDataChanged()
    End Sub

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return GetAvailablePlotOptions(debugMode)
    End Function
    Public Shared Function GetAvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return New List(Of PlotOption)({_poDisplayDensePointsAsHatched,
                                        _poDisplayQuadTreeBoundaryBins})
    End Function

    ''' <summary>
    ''' Returns a new List, so changing it leaves this instance untouched.
    ''' </summary>
    Public Function CopyPointList() As List(Of PointM)
        Return _pointM.ToList()
    End Function

    ''' <summary>
    ''' Unlike the constructors, this adopts the caller's list as the buffer without copying it.
    ''' Later changes made through that list show up here, and the cached extreme indexes are not
    ''' recomputed for them.
    ''' </summary>
    Public Shared Function FromBuffers(points As IList(Of PointM)) As MultiPoint
        Dim mp As MultiPoint = New MultiPoint(New PointMs)
        mp.OverrideBuffersAndReinitialize(points)
        Return mp
    End Function

    ''' <summary>
    ''' Swaps in a new buffer and then refreshes the derived data. Derived classes use this to
    ''' rebuild in place.
    ''' </summary>
    Protected Sub OverrideBuffersAndReinitialize(points As IList(Of PointM))
        _pointM = points

        PointDataChanged()
    End Sub

    ''' <summary>
    ''' Runs after every buffer change. It discards the grid index only in grid mode, so
    ''' EnsureSpatialIndex rebuilds it from the new points. It then recomputes the eight
    ''' extreme-point indexes that the extent properties and ComputeExtent depend on.
    ''' </summary>
    Protected Overridable Sub PointDataChanged()
        If UsingQuadTree = False Then
            _pointSpatialIndex = Nothing
        End If

        '/// Compute max/min indexes for computing extent when requested.
        PointMs.MaxMinIndexes(_pointM,
                              _maxX, _minX, _maxY, _minY, _maxZ, _minZ, _maxM, _minM)
    End Sub

#End Region

#Region " Parameters "
    ''' <summary>
    ''' Bin item count passed to the QuadTree constructor in EnsureSpatialIndex. The default is 100,
    ''' and only RegenerateQuadTree changes it.
    ''' </summary>
    Protected _quadTreeBinNumItems As Integer = 100
#End Region

#Region " Implements IPoints "
    Default Public ReadOnly Property Item(idx As Integer) As PointM
        Get
            Return _pointM(idx)
        End Get
    End Property
    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
    ''' <summary>
    ''' Enumerates the live buffer in stored order. No copy is taken, so the sequence reflects the
    ''' list as it is during enumeration.
    ''' </summary>
    Public Iterator Function GetEnumerator() As IEnumerator(Of PointM) Implements IEnumerable(Of PointM).GetEnumerator
        For Each pt As PointM In _pointM
            Yield pt
        Next
    End Function

    ''' <summary>
    ''' Arithmetic mean of X and Y only; Z and M are dropped. Example: (0,0) and (2,4) give (1,2).
    ''' With no points, both sums are 0 and Count is 0, so Double division yields a NaN point.
    ''' </summary>
    Public Overrides Function Centroid() As PointM
        Dim sumX As Double
        Dim sumY As Double
        For i As Integer = 0 To _pointM.Count - 1
            sumX += _pointM(i).X
            sumY += _pointM(i).Y
        Next
        Return New PointM(sumX / _pointM.Count,
                              sumY / _pointM.Count)
    End Function

    ''' <summary>
    ''' Feeds the whole point list into the hash, so the hash depends on the points and on their
    ''' order.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(hash As Utility.Hash)
        hash.Add(_pointM)
    End Sub
#End Region

#Region " Extents "
    ''' <summary>
    ''' Chooses the Extent overload from the cached Z and M indexes, where -1 means that dimension
    ''' is absent. Example: points carrying M but no Z take the XYM branch, which stores NaN for
    ''' both Z bounds.
    ''' </summary>
    Public Overridable Function ComputeExtent() As Extent
        If _maxZ = -1 Then
            If _maxM = -1 Then
                Return GetExtentXY()
            Else
                Return GetExtentXYM()
            End If
        Else
            If _maxM = -1 Then
                Return GetExtentXYZ()
            Else
                Return GetExtentXYZM()
            End If
        End If
    End Function
    Private Function GetExtentXY() As Extent
        Return New Extent(MaxX,
                          MinX,
                          MaxY,
                          MinY)
    End Function
    Private Function GetExtentXYZ() As Extent
        Return New Extent(MaxX,
                          MinX,
                          MaxY,
                          MinY,
                          MaxZ,
                          MinZ)
    End Function
    Private Function GetExtentXYM() As Extent
        Return New Extent(MaxX,
                          MinX,
                          MaxY,
                          MinY,
                          Double.NaN,
                          Double.NaN,
                          MaxM,
                          MinM)
    End Function
    Private Function GetExtentXYZM() As Extent
        Return New Extent(MaxX,
                          MinX,
                          MaxY,
                          MinY,
                          MaxZ,
                          MinZ,
                          MaxM,
                          MinM)
    End Function
#End Region

#Region " Part "
    ''' <summary>
    ''' Indexed coordinate accessors; an out-of-range index throws from the underlying list.
    ''' </summary>
    ReadOnly Property X(ByVal index As Integer) As Double
        Get
            Return _pointM(index).X
        End Get
    End Property
    ReadOnly Property Y(ByVal index As Integer) As Double
        Get
            Return _pointM(index).Y
        End Get
    End Property
    ReadOnly Property Z(ByVal index As Integer) As Double
        Get
            Return _pointM(index).Z
        End Get
    End Property
    ReadOnly Property M(ByVal index As Integer) As Double
        Get
            Return _pointM(index).M
        End Get
    End Property

    Public Function PointMCount() As Integer Implements IPoints.PointMCount
        Return Count
    End Function

    Public Function PointM(index As Integer) As PointM Implements IPoints.PointM
        Return _pointM(index)
    End Function

    ''' <summary>
    ''' LINQ First and Last throw InvalidOperationException on an empty set.
    ''' </summary>
    Public Function FirstPointM() As PointM Implements IPoints.FirstPointM
        Return _pointM.First()
    End Function
    Public Function LastPointM() As PointM Implements IPoints.LastPointM
        Return _pointM.Last()
    End Function

    ''' <summary>
    ''' New PointMs holding the current points; later edits to either collection do not affect the
    ''' other.
    ''' </summary>
    Public Function CopyPoints() As PointMs
        Dim points As New PointMs
        points.AddRange(_pointM)
        Return points
    End Function

    ''' <summary>
    ''' Drops a point only when it equals, in X and Y, the point immediately before it in the stored
    ''' order. Example: A,A,B,A becomes A,B,A, and A,A,A becomes A. The comparison always uses the
    ''' previous stored point, not the previous kept point.
    ''' </summary>
    Public Function CopyPointsNoConsecutiveDuplicates() As PointMs
        Dim points As New PointMs
        ' Seed for the first comparison, so the first point is tested against PointM.NullPoint.
        Dim pm0 As PointM = RasMapperLib.PointM.NullPoint()
        For i As Integer = 0 To _pointM.Count - 1
            Dim pm1 As PointM = _pointM(i)
            If Not pm0.EqualXY(pm1) Then
                points.Add(pm1)
            End If

            pm0 = pm1
        Next
        Return points
    End Function

#Region " Insert Points "
    ''' <summary>
    ''' Points <paramref name="insertPoints"/> are inserted into this <see cref="MultiPoint"/>
    ''' at sorted indexes specified by <paramref name="sortedIndexes"/>. 
    ''' <paramref name="insertPoints"/> and <paramref name="sortedIndexes"/> must be of the
    ''' same size.
    ''' </summary>
    Protected Sub InsertPoints_InternalMutable(ByVal sortedIndexes As IList(Of Integer), ByVal insertPoints As IList(Of PointM))
        '
        ' Null condition
        '
        If sortedIndexes Is Nothing OrElse insertPoints Is Nothing Then Exit Sub

        '
        ' If sortedIndexes and insertPoints are not the same size, throw an exception
        '
        If sortedIndexes.Count <> insertPoints.Count Then Throw New ArgumentException()

        '
        ' Checks if at least one point is being inserted
        '
        If sortedIndexes.Count = 0 Then Exit Sub

        '
        ' Get remaining points
        '
        Dim newPoints As PointMs = New PointMs(_pointM.Count + insertPoints.Count)
        ' sortedIndexes are positions in the merged result, not positions in the old list. Each
        ' inserted point is placed when the output length reaches its index. Example: old [a,b,c],
        ' indexes [0,1,4] and inserts [x,y,z] produce [x,y,a,b,z,c], with x, y and z at 0, 1 and
        ' 4.
        Dim sortedInsertIndex As Integer = 0

        For i As Integer = 0 To _pointM.Count - 1
            ' Checked once before each existing point is copied. A match starts a run of inserts.
            If sortedInsertIndex < sortedIndexes.Count AndAlso newPoints.Count = sortedIndexes(sortedInsertIndex) Then
                ' Tracks the position the next insert would take, so consecutive indexes such as
                ' 0,1 are placed back to back before the old point at that slot.
                Dim insertPointIndex As Integer = newPoints.Count
                Do
                    newPoints.Add(insertPoints(sortedInsertIndex))
                    sortedInsertIndex += 1
                    insertPointIndex += 1
                Loop While sortedInsertIndex < sortedIndexes.Count AndAlso sortedIndexes(sortedInsertIndex) = insertPointIndex
            End If
            newPoints.Add(_pointM(i))
        Next
        '
        ' Copy any remaining points not inserted
        '
        If sortedInsertIndex < insertPoints.Count Then
            ' Indexes at or past the end of the merged list are appended here in order. Example:
            ' index 10 on a 3-point set places the point at position 3.
            For i As Integer = sortedInsertIndex To insertPoints.Count - 1
                newPoints.Add(insertPoints(i))
            Next
        End If

        ' The buffer becomes a PointMs, which can grow, so later inserts and deletes work on it
        ' directly.
        _pointM = newPoints
        PointDataChanged()
    End Sub

    ''' <summary>
    ''' Inserts <paramref name="points"/> into this <see cref="MultiPoint"/>.
    ''' </summary>
    Protected Sub InsertPoints_InternalMutable(ByVal startIdx As Integer, ByVal points As IList(Of PointM))
        ' An empty insert returns early and leaves both the buffer and the cached indexes as they
        ' were.
        If points.Count = 0 Then Exit Sub

        Dim newPoints As List(Of PointM) = Nothing
        ' InsertRange writes the merged result into newPoints. A Nothing result leaves an empty
        ' list, so the buffer is never left unset.
        ListExtensionMethods.InsertRange(Of PointM)(_pointM, newPoints, startIdx, points)
        If newPoints Is Nothing Then
            _pointM = New List(Of PointM)
        Else
            _pointM = newPoints
        End If
        PointDataChanged()

    End Sub
#End Region

#Region " Delete Points "
    ''' <summary>
    ''' Indexes can arrive in any order, because each one only sets a flag in a bit array sized to
    ''' Count. Each index has to lie in the range 0 to Count-1.
    ''' </summary>
    Protected Sub DeletePoints_InternalMutable(ByVal indexes As IList(Of Integer))
        '/// Mark all indexes to be deleted.
        Dim markDeleted As New ByteBitArray(Count)
        For Each i As Integer In indexes
            markDeleted(i) = True
        Next

        '/// Remove from the point col - just copy into copy col if not marked for deletion.
        If TypeOf _pointM Is PointM() Then _pointM = New List(Of PointM)(_pointM)
        ' For one or two deletions, removing in place costs little. Walking from the end keeps the
        ' positions of points not yet visited unchanged as items shift.
        If indexes.Count <= 2 Then
            For i As Integer = _pointM.Count - 1 To 0 Step -1
                If markDeleted(i) Then
                    _pointM.RemoveAt(i)
                End If
            Next
        Else
            ' When the index count equals the point count, the buffer is simply cleared instead of
            ' being filtered.
            If indexes.Count = _pointM.Count Then
                _pointM.Clear()
            Else
                ' For larger batches, a single pass keeps the unmarked points in their original
                ' order. This avoids a separate shift for every removal.
                Dim copyCol As New List(Of PointM)(_pointM.Count - indexes.Count)
                For i As Integer = 0 To _pointM.Count - 1
                    If markDeleted(i) = False Then
                        copyCol.Add(_pointM(i))
                    End If
                Next
                _pointM = copyCol
            End If
        End If

        PointDataChanged()
    End Sub
    ''' <summary>
    ''' RemoveRange writes the shortened list into newPoints. The Nothing check covers the case
    ''' where it reassigns that argument to Nothing.
    ''' </summary>
    Protected Sub DeletePoints_InternalMutable(ByVal start As Integer, ByVal count As Integer)
        Dim newPoints As New List(Of PointM)
        ListExtensionMethods.RemoveRange(Of PointM)(_pointM, newPoints, start, count)
        If newPoints Is Nothing Then
            _pointM = New List(Of PointM)
        Else
            _pointM = newPoints
        End If
        PointDataChanged()
    End Sub
#End Region

    ''' <summary>
    ''' Appends to the target without clearing it, so existing contents of pointMs are kept ahead of
    ''' these points.
    ''' </summary>
    Public Sub CopyTo(pointMs As PointMs)
        pointMs.AddRange(_pointM)
    End Sub
    ''' <summary>
    ''' Appends in reverse stored order; the target keeps its earlier contents.
    ''' </summary>
    Public Sub CopyToReverse(pointMs As PointMs)
        For i As Integer = _pointM.Count - 1 To 0 Step -1
            pointMs.Add(_pointM(i))
        Next
    End Sub

#End Region

#Region " Accessors and Properties "
    ''' <summary>
    ''' Label such as "Points" plus a suffix that PointLabel builds from the Z and M flags.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Points" & PointLabel(HasZ, HasM)
    End Function
    ''' <summary>
    ''' Each point contributes X,Y, then Z and M when present, each followed by ", ", so the text
    ''' ends with a trailing separator.
    ''' </summary>
    Public Overrides ReadOnly Property SummaryText() As String
        Get
            Dim s As String = ""
            For i As Integer = 0 To Count - 1
                s &= _pointM(i).X.ToString() & "," & _pointM(i).Y.ToString()
                If HasZ Then
                    s &= "," & _pointM(i).Z.ToString()
                End If
                If HasM Then
                    s &= "," & _pointM(i).M.ToString()
                End If
                s &= ", "
                ' The length is checked only after a point is appended, so the result can run past
                ' 128 characters by one point's text.
                If s.Length > 128 Then
                    Exit For
                End If
            Next
            Return s
        End Get
    End Property
#End Region

#Region " Spatial Operations "
    ''' <summary>
    ''' Called by PointSetLayer to plot just the nearest point over the min distance.
    ''' </summary>
    Friend Sub PlotPoint(ByVal raster As RasterM, ByVal g As IGraphics, ByVal symbology As Symbology,
                         ByVal nearDistance As Double,
                         ByVal point As PointM)
        ' Builds the index if needed. The candidate search below then reads _pointQuadTree
        ' directly.
        EnsureSpatialIndex()

        ' Takes every point within nearDistance of the query, together with its coordinates, so
        ' the loop can measure distances without going back to _pointM.
        Dim possibles As List(Of Tuple(Of Integer, Geospatial.Vectors.Point)) = _pointQuadTree.GetAllValuesAndCoordinatesWithinCircle(point.X, point.Y, nearDistance)
        Dim target As Geospatial.Vectors.Point = New Geospatial.Vectors.Point(point.X, point.Y)
        Dim nearest As Geospatial.Vectors.Point = Nothing
        Dim nearDist As Double = Double.MaxValue
        ' Keeps the strictly closer candidate, so on equal distances the first candidate returned
        ' wins.
        For i As Integer = 0 To possibles.Count - 1
            If possibles(i).Item2.DistanceTo(target) < nearDist Then
                nearest = possibles(i).Item2
                nearDist = possibles(i).Item2.DistanceTo(target)
            End If
        Next

        ' Only the single nearest candidate is drawn, as a Point feature using the given
        ' symbology.
        Dim p As Point = New Point(nearest.X, nearest.Y)
        p.PlotFeature(raster, g, symbology, Nothing)
    End Sub

    ''' <summary>
    ''' Any MultiPoint or subclass can match. The points are compared pairwise in stored order, so
    ''' the same points in a different order are not equal.
    ''' </summary>
    Public Overrides Function EqualXY(feature As Feature) As Boolean
        If TypeOf feature Is MultiPoint Then
            Dim ms As MultiPoint = CType(feature, MultiPoint)
            ' A count mismatch fails before any coordinates are compared.
            If ms.Count <> _pointM.Count Then
                Return False
            Else
                For i As Integer = 0 To _pointM.Count - 1
                    If _pointM(i).EqualXY(ms.PointM(i)) = False Then
                        Return False
                    End If
                Next
                Return True
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same pairwise order rule as EqualXY, but each pair is tested within tolerance.
    ''' </summary>
    Public Overrides Function RoughlyEqualXY(feature As Feature, tolerance As Double) As Boolean
        ' Receive the out values from PointM.RoughlyEqualXY; they are overwritten on each pair and
        ' never read.
        Dim d1 As Double
        Dim d2 As Double
        If TypeOf feature Is MultiPoint Then
            Dim ms As MultiPoint = CType(feature, MultiPoint)
            If ms.Count <> _pointM.Count Then
                Return False
            Else
                For i As Integer = 0 To _pointM.Count - 1
                    If _pointM(i).RoughlyEqualXY(ms.PointM(i),
                                                 tolerance,
                                                 d1,
                                                 d2) = False Then
                        Return False
                    End If
                Next
                Return True
            End If
        Else
            Return False
        End If
    End Function

#Region " Spatial Index "
    ''' <summary>
    ''' Quad tree over point indexes. It stays Nothing until EnsureSpatialIndex runs, and holds the
    ''' shared NullQuadTree for an empty set.
    ''' </summary>
    Protected _pointQuadTree As Geospatial.DataStructures.QuadTree(Of Integer) = Nothing
    ''' <summary>
    ''' Returns True if a spatial index was created as a result of calling this function.
    ''' Returns False if a spatial index already existed.
    ''' </summary>
    Public Overridable Function EnsureSpatialIndex() As Boolean
        ' In quad tree mode, True means a tree was built or the empty sentinel was assigned on
        ' this call. Grid mode always returns True, whether or not an index already existed.
        If UsingQuadTree Then
            Dim generated As Boolean = False

            If _pointQuadTree Is Nothing OrElse _pointQuadTree.Equals(Geospatial.DataStructures.QuadTree(Of Integer).NullQuadTree) Then
                '/// Compute the spatial index.
                If Count > 0 Then
                    generated = True
                    Dim extent As Extent = ComputeExtent()
                    ' The tree spans the point extent from lower-left to upper-right. The fixed
                    ' arguments 4^2 and 16^2 evaluate to 16 and 256, and _quadTreeBinNumItems is
                    ' passed between them. Each point is stored by its list index, so query
                    ' results map straight back into _pointM.
                    _pointQuadTree = New Geospatial.DataStructures.QuadTree(Of Integer)(New Geospatial.Vectors.Point(extent.Left, extent.Bottom),
                                                                                        New Geospatial.Vectors.Point(extent.Right, extent.Top),
                                                                                        4 ^ 2,
                                                                                        _quadTreeBinNumItems,
                                                                                        16 ^ 2)
                    For idx As Integer = 0 To _pointM.Count - 1
                        _pointQuadTree.Insert(_pointM(idx).X, _pointM(idx).Y, idx)
                    Next
                End If
            End If

            ' With no points, the NullQuadTree sentinel is stored. The earlier test accepts that
            ' sentinel, so a later call with points present still builds a real tree.
            If _pointQuadTree Is Nothing AndAlso Count = 0 Then
                _pointQuadTree = Geospatial.DataStructures.QuadTree(Of Integer).NullQuadTree
                generated = True
            End If

            Return generated
        Else
            ' No grid index is built for an empty set, so GetPointSpatialIndex can return Nothing
            ' in that case.
            If _pointSpatialIndex Is Nothing AndAlso Count > 0 Then
                '/// Compute the spatial index.
                _pointSpatialIndex = New SpatialIndex(Of Integer)(ComputeExtent(), 4096)
                For idx As Integer = 0 To _pointM.Count - 1
                    _pointSpatialIndex.Add(_pointM(idx), idx)
                Next
            End If

            ' The grid uses 4096 as its size argument and is bounded by the current extent.
            Return True
        End If

    End Function
    ''' <summary>
    ''' Discards the tree and rebuilds it at once with the new bin item count, which is kept for
    ''' later rebuilds too.
    ''' </summary>
    Public Sub RegenerateQuadTree(binNumItems As Integer)
        _quadTreeBinNumItems = binNumItems
        _pointQuadTree = Nothing
        EnsureSpatialIndex()
    End Sub
    ''' <summary>
    ''' Each getter throws when called in the other index mode, and builds its index on first use.
    ''' </summary>
    Public Function GetPointQuadTree() As Geospatial.DataStructures.QuadTree(Of Integer)
        If UsingQuadTree = False Then Throw New Exception("This class is not using the point quad tree.")
        EnsureSpatialIndex()
        Return _pointQuadTree
    End Function
    Public Function GetPointSpatialIndex() As SpatialIndex(Of Integer)
        If UsingQuadTree Then Throw New Exception("This class is not using the point spatial index.")
        EnsureSpatialIndex()
        Return _pointSpatialIndex
    End Function
#End Region

    ''' <summary>
    ''' Below the threshold, points are tested one by one. Above it, the index supplies candidates
    ''' that are re-tested with the same CloseTo check, so both paths use the same hit rule. Returns
    ''' at the first hit and returns False on an empty set.
    ''' </summary>
    Public Overrides Function Intersects(pointM As PointM, nearDistance As Double) As Boolean
        Dim distance As Double = nearDistance

        If _pointM.Count < SpatialIndexMinPointCount Then
            For i As Integer = 0 To _pointM.Count - 1
                If pointM.CloseTo(_pointM(i), distance) Then
                    Return True
                End If
            Next
        Else
            EnsureSpatialIndex() '/// So intersect test doesn't need to be in a lock.

            Dim possibles As List(Of Integer) = Nothing
            If UsingQuadTree Then
                possibles = _pointQuadTree.GetAllValuesWithinCircle(pointM.X, pointM.Y, distance)
            Else
                possibles = _pointSpatialIndex.GetElements(pointM.X, pointM.Y, distance, True)
            End If
            ' Index results are positions in _pointM, which is the value each point was inserted
            ' under.
            For Each idx As Integer In possibles
                If pointM.CloseTo(_pointM(idx), distance) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same two-path scheme as the point overload, with the hit rule extent.Contains applied to
    ''' every candidate.
    ''' </summary>
    Public Overrides Function Intersects(extent As Extent) As Boolean
        If _pointM.Count < SpatialIndexMinPointCount Then
            For i As Integer = 0 To _pointM.Count - 1
                If extent.Contains(_pointM(i)) Then
                    Return True
                End If
            Next
        Else
            EnsureSpatialIndex()

            Dim possibles As List(Of Integer) = Nothing
            If UsingQuadTree Then
                possibles = _pointQuadTree.GetAllValuesWithinRectangle(extent.Left,
                                                                       extent.Bottom,
                                                                       extent.Right,
                                                                       extent.Top)
            Else
                possibles = _pointSpatialIndex.GetElements(extent, True)
            End If
            For Each idx As Integer In possibles
                If extent.Contains(_pointM(idx)) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Gets the index of the point nearest to the passed point and the distance.
    ''' </summary>
    Public Function NearestPointIndex(pointM As PointM, ByRef distance As Double) As Integer
        ' Linear scan that ignores the spatial index. With no points, it returns 0 and leaves
        ' distance at Double.MaxValue, so callers can detect the empty case from the distance.
        ' Ties keep the lower index.
        Dim nearestIdx As Integer = 0
        distance = Double.MaxValue

        For i As Integer = 0 To _pointM.Count - 1
            Dim pt As PointM = _pointM(i)
            Dim d As Double = pt.DistanceTo(pointM)
            If d < distance Then
                nearestIdx = i
                distance = d
            End If
        Next

        Return nearestIdx
    End Function

    ''' <summary>
    ''' Both overloads read _pointQuadTree without building it, so EnsureSpatialIndex has to have
    ''' run first in quad tree mode.
    ''' </summary>
    Public Function SpatialQueryFIDs(ext As Extent) As List(Of Integer)
        Return _pointQuadTree.GetAllValuesWithinRectangle(ext.Left, ext.Bottom, ext.Right, ext.Top)
    End Function
    Public Function SpatialQueryFIDs(point As PointM, nearDistance As Double) As List(Of Integer)
        Return _pointQuadTree.GetAllValuesWithinCircle(point.X, point.Y, nearDistance)
    End Function

    Public Sub SelectPoints(withinExtent As Extent, selectionMode As SelectionMode,
                            selectionRange As SelectionRange,
                            workingSelectedSet As SelectedFeature)
        ' SelectNew clears the set before adding; Append keeps the existing selection.
        If selectionMode = RasMapperLib.SelectionMode.SelectNew Then
            workingSelectedSet.ClearSelection()
        End If

        workingSelectedSet.OpenFeature()

        Dim possibles As IList(Of Integer) = Nothing

        ' Below the threshold every index is a candidate. Containment is still checked in the
        ' loops below.
        If _pointM.Count < SpatialIndexMinPointCount Then
            possibles = Enumerable.Range(0, _pointM.Count).ToList()
        Else
            EnsureSpatialIndex()
            If UsingQuadTree Then
                possibles = _pointQuadTree.GetAllValuesWithinRectangle(withinExtent.Left, withinExtent.Bottom, withinExtent.Right, withinExtent.Top)
            Else
                possibles = _pointSpatialIndex.GetElements(withinExtent, True)
            End If
        End If

        ' Candidates are re-tested with withinExtent.Contains, so only points actually inside the
        ' extent change state.
        If selectionMode = RasMapperLib.SelectionMode.SelectNew OrElse
           selectionMode = RasMapperLib.SelectionMode.Append Then

            '/// Adds to selection of points - a cursor select.
            For Each pointIdx As Integer In possibles
                If withinExtent.Contains(_pointM(pointIdx)) Then
                    workingSelectedSet.SelectPoint(pointIdx)

                    ' SelectSingle stops at the first contained candidate. That is the lowest
                    ' index on the linear path, but quad tree order on the indexed path. Deselect
                    ' and Toggle ignore selectionRange.
                    If selectionRange = RasMapperLib.SelectionRange.SelectSingle Then '/// For cursor mode and Windows Layer Referenced Layer.
                        Exit Sub
                    End If
                End If
            Next

        ElseIf selectionMode = RasMapperLib.SelectionMode.Deselect Then

            For Each pointIdx As Integer In possibles
                If withinExtent.Contains(_pointM(pointIdx)) Then
                    workingSelectedSet.RemovePoint(pointIdx)
                End If
            Next

        ElseIf selectionMode = RasMapperLib.SelectionMode.Toggle Then

            For Each pointIdx As Integer In possibles
                If withinExtent.Contains(_pointM(pointIdx)) Then
                    workingSelectedSet.TogglePoint(pointIdx)
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' A point counts as inside when spatialIdx.GetElements returns at least one element for it.
    ''' The mode handling matches the extent overload, but this overload never stops early.
    ''' </summary>
    Public Sub SelectPoints(spatialIdx As SpatialIndex(Of Integer), selectionMode As SelectionMode,
                            workingSelectedSet As SelectedFeature)
        If selectionMode = RasMapperLib.SelectionMode.SelectNew Then
            workingSelectedSet.ClearSelection()
        End If

        workingSelectedSet.OpenFeature()


        Dim possibles As IList(Of Integer) = Nothing

        If _pointM.Count < SpatialIndexMinPointCount Then
            possibles = Enumerable.Range(0, _pointM.Count).ToList()
        Else
            '/// Do ensure spatial index just to generate indexes and other core data structures (not because a spatial index is needed).
            EnsureSpatialIndex()
            If UsingQuadTree Then
                ' The query rectangle comes from spatialIdx.Extent, cast to RasterM, and is used
                ' only to narrow the candidates.
                Dim ext As Extent = CType(spatialIdx.Extent, RasterM).ComputeExtent()
                possibles = _pointQuadTree.GetAllValuesWithinRectangle(ext.Left, ext.Bottom, ext.Right, ext.Top)
            Else
                possibles = _pointSpatialIndex.GetElements(spatialIdx.Extent, True)
            End If
        End If

        If selectionMode = RasMapperLib.SelectionMode.SelectNew OrElse
            selectionMode = RasMapperLib.SelectionMode.Append Then
            '/// Adds to selection of points - a cursor select.
            For Each pointIdx As Integer In possibles
                If spatialIdx.GetElements(_pointM(pointIdx)).Count > 0 Then
                    workingSelectedSet.SelectPoint(pointIdx)
                End If
            Next
        ElseIf selectionMode = RasMapperLib.SelectionMode.Deselect Then
            For Each pointIdx As Integer In possibles
                If spatialIdx.GetElements(_pointM(pointIdx)).Count > 0 Then
                    workingSelectedSet.RemovePoint(pointIdx)
                End If
            Next
        ElseIf selectionMode = RasMapperLib.SelectionMode.Toggle Then
            For Each pointIdx As Integer In possibles
                If spatialIdx.GetElements(_pointM(pointIdx)).Count > 0 Then
                    workingSelectedSet.TogglePoint(pointIdx)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Convenience overloads that return a fresh SelectedFeature filled in SelectNew mode.
    ''' </summary>
    Public Function SelectPoints(withinExtent As Extent, selectionRange As SelectionRange) As SelectedFeature
        Dim points As SelectedFeature = New SelectedFeature(0)
        points.OpenFeature()
        SelectPoints(withinExtent, SelectionMode.SelectNew, selectionRange, points)
        Return points
    End Function
    ''' <summary>
    ''' Selection region is the Extent built around pt with radius for both dimensions, not a
    ''' circle.
    ''' </summary>
    Public Function SelectPoints(pt As PointM, radius As Double, selectionRange As SelectionRange) As SelectedFeature
        Dim ext As Extent = New Extent(pt, radius, radius)
        Dim points As SelectedFeature = New SelectedFeature(0)
        points.OpenFeature()
        SelectPoints(ext, SelectionMode.SelectNew, selectionRange, points)
        Return points
    End Function
#End Region

#Region " Labeling "
    ''' <summary>
    ''' First stored point. An empty set returns (MinValue, MinValue) as a sentinel instead of
    ''' throwing.
    ''' </summary>
    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        If _pointM.Count > 0 Then
            Return _pointM.First
        Else
            Return New PointM(Double.MinValue, Double.MinValue)
        End If
    End Function
#End Region

#Region " Extents "
    ''' <summary>
    ''' Derived from the cached min indexes: a dimension counts as present when an index was found
    ''' for it.
    ''' </summary>
    Public Overrides ReadOnly Property HasZ() As Boolean
        Get
            Return _minZ > -1
        End Get
    End Property
    Public Overrides ReadOnly Property HasM() As Boolean
        Get
            Return _minM > -1
        End Get
    End Property

    ''' <summary>
    ''' Each X/Y property returns NaN when the set is empty or the cached index is undefined.
    ''' Otherwise it reads that point's coordinate. Example: _maxX = 3 returns the X of the fourth
    ''' point.
    ''' </summary>
    Public Overrides ReadOnly Property MaxX() As Double
        Get
            If Count = 0 OrElse _maxX < 0 Then Return Double.NaN
            Return _pointM(_maxX).X
        End Get
    End Property
    Public Overrides ReadOnly Property MinX() As Double
        Get
            If Count = 0 OrElse _minX < 0 Then Return Double.NaN
            Return _pointM(_minX).X
        End Get
    End Property
    Public Overrides ReadOnly Property MaxY() As Double
        Get
            If Count = 0 OrElse _maxY < 0 Then Return Double.NaN
            Return _pointM(_maxY).Y
        End Get
    End Property
    Public Overrides ReadOnly Property MinY() As Double
        Get
            If Count = 0 OrElse _minY < 0 Then Return Double.NaN
            Return _pointM(_minY).Y
        End Get
    End Property
    Public Overrides ReadOnly Property MaxZ() As Double
        Get
            If HasZ = False Then Return Double.NaN
            Return _pointM(_maxZ).Z
        End Get
    End Property
    Public Overrides ReadOnly Property MinZ() As Double
        Get
            If HasZ = False Then Return Double.NaN
            Return _pointM(_minZ).Z
        End Get
    End Property
    Public Overrides ReadOnly Property MaxM() As Double
        Get
            If HasM = False Then Return Double.NaN
            Return _pointM(_maxM).M
        End Get
    End Property
    Public Overrides ReadOnly Property MinM() As Double
        Get
            If HasM = False Then Return Double.NaN
            Return _pointM(_minM).M
        End Get
    End Property

    ''' <summary>
    ''' True only when an X index exists and MaxY is a number.
    ''' </summary>
    Public Overrides ReadOnly Property MaxMinXYDefined() As Boolean
        Get
            If _maxX = -1 Then Return False
            If Double.IsNaN(MaxY) Then Return False
            Return True
        End Get
    End Property
    Public Sub WriteExtentsToImmediateWindow()
    End Sub
#End Region

#Region " Rendering "
    ''' <summary>
    ''' These four flags keep their initial values, because the private backing fields are assigned
    ''' nowhere else. Points draw with a point symbol and no pen, brush or surface fill.
    ''' </summary>
    Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property
    Private _UsesPointSymbol As Boolean = True
    Public Overrides ReadOnly Property UsesPen() As Boolean
        Get
            Return _UsesPen
        End Get
    End Property
    Private _UsesPen As Boolean = False
    Public Overrides ReadOnly Property UsesBrush() As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property
    Private _UsesBrush As Boolean = False
    Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property
    Private _UsesSurfaceFill As Boolean = False

    ''' <summary>
    ''' Count reads the live buffer, so it follows inserts and deletes right away.
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return _pointM.Count
        End Get
    End Property

#Region " Plot "
    ''' <summary>
    ''' Spatial selection by point is the same test as Intersects.
    ''' </summary>
    Public Overrides Function SpatialSelect(PointM As PointM, nearDistance As Double) As Boolean
        Return Intersects(PointM, nearDistance)
    End Function

    ''' <summary>
    ''' Goes through PlotFeature with no plot options.
    ''' </summary>
    Public Overrides Function PlotGraphic(raster As RasterM, g As Graphics, symbology As Symbology) As Boolean
        Return PlotFeature(raster, CType(g, IGraphics), symbology)
    End Function

    ''' <summary>
    ''' PlotWithSpatialIndex receives no perimeter here, and its hatching branch needs one. This
    ''' entry point therefore never hatches dense bins; only the bin-outline option can take effect.
    ''' </summary>
    Public Overrides Function PlotFeature(raster As RasterM, g As IGraphics, symbology As Symbology,
                                          Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        If _pointM.Count < SpatialIndexMinPointCount Then
            Return PlotWithoutSpatialIndex(raster, g, symbology, skipSubset:=Nothing)
        Else
            EnsureSpatialIndex()
            Return PlotWithSpatialIndex(raster, g, symbology, skipSubset:=Nothing, perimeterPoly:=Nothing, plotOptions:=plotOptions)
        End If
    End Function

    ''' <summary>
    ''' Same as PlotFeature, except it passes perimeterPoly, which allows dense-bin hatching when
    ''' that plot option is on.
    ''' </summary>
    Public Function SmartPlot(raster As RasterM, g As IGraphics, symbology As Symbology,
                              Optional perimeterPoly As Polygon = Nothing,
                              Optional plotOptions As PlotOptionCollection = Nothing) As Boolean

        If _pointM.Count < SpatialIndexMinPointCount Then
            Return PlotWithoutSpatialIndex(raster, g, symbology, skipSubset:=Nothing)
        Else
            EnsureSpatialIndex()
            Return PlotWithSpatialIndex(raster, g, symbology, skipSubset:=Nothing, perimeterPoly:=perimeterPoly, plotOptions:=plotOptions)
        End If
    End Function

    ''' <summary>
    ''' Despite its name, this draws every point except those listed in subset, which is passed
    ''' through as the skip list.
    ''' </summary>
    Public Function PlotWithoutSubset(raster As RasterM, g As IGraphics, symbology As Symbology,
                                      subset As IEnumerable(Of Integer),
                                      Optional perimeterPoly As Polygon = Nothing,
                                      Optional plotOptions As PlotOptionCollection = Nothing) As Boolean

        If _pointM.Count < SpatialIndexMinPointCount Then
            Return PlotWithoutSpatialIndex(raster, g, symbology, subset)
        Else
            EnsureSpatialIndex()
            Return PlotWithSpatialIndex(raster, g, symbology, skipSubset:=subset, perimeterPoly:=perimeterPoly, plotOptions:=plotOptions)
        End If
    End Function

    ''' <summary>
    ''' Draws only the listed indexes, always by linear lookup. Indexes outside 0 to Count-1 are
    ''' ignored.
    ''' </summary>
    Public Overridable Function PlotSubset(raster As RasterM, g As IGraphics, symbology As Symbology,
                                           subset As IEnumerable(Of Integer)) As Boolean
        Return PlotSubsetWithoutSpatialIndex(raster, g, symbology, subset)
    End Function
#End Region

#Region " PlotSpatialIndex "
    Private Function PlotWithSpatialIndex(raster As RasterM, g As IGraphics, symbology As Symbology,
                                          Optional skipSubset As IEnumerable(Of Integer) = Nothing,
                                          Optional perimeterPoly As Polygon = Nothing,
                                          Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        Dim stw As Stopwatch = Stopwatch.StartNew()

        Dim someThingPlotted As Boolean = False

        Dim extent As Extent = raster.ComputeExtent()

        ' Quad tree path: it works per bin so that whole bins can be drawn without per-point
        ' clipping or replaced by hatching. The grid path below only draws points.
        If UsingQuadTree Then
            Dim allBinsToCrossHatch As HashSet(Of Bin(Of Integer))
            allBinsToCrossHatch = New HashSet(Of Bin(Of Integer))

            ' The TIN of the perimeter is built only when a perimeter is given. GetBinPolygon uses
            ' it to test whether all four bin corners lie inside the perimeter.
            Dim tinFactory As DelaunayTINFactory = New DelaunayTINFactory(0.01)
            Dim perimTin As DevelopmentTin = Nothing
            If perimeterPoly IsNot Nothing Then
                perimTin = tinFactory.ComputeTIN(perimeterPoly, Nothing, Nothing, Nothing, False, Double.NaN, Nothing, Nothing, Nothing, Nothing, Double.NaN)
            End If


            ' The polygon cache and neighbour map are keyed by bins of the current tree. After a
            ' rebuild the old bins are stale, so both are reset here before any lookup.
            If _pointQuadTree.Dirty Then
                'The point quadtree got regenerated since the last time these dictionaries were filled in, so we need to start over with them
                _qtLeafBinToPolygon.Clear()
                _binsToNeighbors = _pointQuadTree.GetAllNeighborsOfBins()
            End If

            ' Debug overlay: outlines every leaf bin with a black pen and a fully transparent
            ' fill, independent of the view extent.
            If plotOptions IsNot Nothing AndAlso plotOptions(sDisplayQuadTreeBins) = True Then 'Then display the bins
                Dim allLeafBins As List(Of Bin(Of Integer)) = _pointQuadTree.GetAllLeafBins()
                Using binPen As New Pen(Color.Black, 1), binBrush As New SolidBrush(Color.FromArgb(0, Color.Black))
                    For Each leaf In allLeafBins
                        Dim p As PointM = New PointM(leaf.Center.X - leaf.SideLen / 2, leaf.Center.Y - leaf.SideLen / 2)
                        Dim q As PointM = New PointM(leaf.Center.X + leaf.SideLen / 2, leaf.Center.Y - leaf.SideLen / 2)
                        Dim r As PointM = New PointM(leaf.Center.X - leaf.SideLen / 2, leaf.Center.Y + leaf.SideLen / 2)
                        Dim s As PointM = New PointM(leaf.Center.X + leaf.SideLen / 2, leaf.Center.Y + leaf.SideLen / 2)

                        ' Corners run lower-right, upper-right, upper-left, lower-left.
                        Dim binAsPolygon As PointMs = New PointMs()
                        binAsPolygon.Add(q)
                        binAsPolygon.Add(s)
                        binAsPolygon.Add(r)
                        binAsPolygon.Add(p)

                        Dim poly As Polygon = New Polygon(binAsPolygon)
                        poly.PlotFeature(raster, g, binPen, binBrush, Nothing)
                    Next
                End Using
            End If


            Dim completeBins As List(Of Bin(Of Integer)) = Nothing
            Dim partialBins As List(Of Bin(Of Integer)) = Nothing
            _pointQuadTree.QueryRectangle(extent.Left, extent.Bottom, extent.Right, extent.Top, partialBins, completeBins) 'Get all the bins that are encompassed by the extent that want to be plotted, and separate them into those that are completely encompassed and those that are only partially encompassed

            ' One mask cell per raster cell, shared by every TryPlotMasked call in this draw.
            Dim mask As Byte(,) = New Byte(raster.Rows - 1, raster.Cols - 1) {}


            ' Records a CheckState per bin during the density pass. The merge step reads and
            ' updates it afterward.
            Dim alreadyCheckedBins As Dictionary(Of Bin(Of Integer), CheckState) = New Dictionary(Of Bin(Of Integer), CheckState)()
            ' Hatching needs both the option and a perimeter, because bin polygons are clipped to
            ' the perimeter.
            If plotOptions IsNot Nothing AndAlso plotOptions(sDisplayDensePointsAsHatched) AndAlso perimeterPoly IsNot Nothing Then 'Then this option was selected to be displayed, plot the bins and points
                For Each bin In completeBins
                    PlotPointsAndCompileCrossHatchedBins(bin, raster, g, symbology, skipSubset, perimeterPoly, perimTin, mask, allBinsToCrossHatch, alreadyCheckedBins, AddressOf PlotPointsCompleteBin)
                Next

                For Each bin In partialBins
                    PlotPointsAndCompileCrossHatchedBins(bin, raster, g, symbology, skipSubset, perimeterPoly, perimTin, mask, allBinsToCrossHatch, alreadyCheckedBins, AddressOf PlotPointsPartialBin)
                Next

                ' Each hatched leaf starts an upward merge, so adjacent dense bins whose four
                ' siblings are all hatched can be drawn as one larger parent polygon.
                Dim alreadyConsideredBins As HashSet(Of Bin(Of Integer)) = New HashSet(Of Bin(Of Integer))()
                Dim allBinsToPolygonify As List(Of Bin(Of Integer)) = New List(Of Bin(Of Integer))()

                For Each bin In allBinsToCrossHatch
                    If alreadyConsideredBins.Contains(bin) = False Then
                        alreadyConsideredBins.Add(bin)
                        GetAllBinsToPolygonify(bin, alreadyCheckedBins, alreadyConsideredBins, allBinsToPolygonify)
                    End If
                Next

                ' Merged parent bins are not in the leaf polygon cache, so their polygons are
                ' built again on each draw.
                For i As Integer = 0 To allBinsToPolygonify.Count - 1
                    Dim poly As Polygon = Nothing
                    If _qtLeafBinToPolygon.TryGetValue(allBinsToPolygonify(i), poly) Then
                        poly.PlotHatched(raster, g, New Pen(Color.Transparent, 0), Drawing2D.HatchStyle.LargeCheckerBoard, Color.Black, Nothing)
                    Else
                        Dim binPoly As Polygon = GetBinPolygon(perimeterPoly, perimTin, allBinsToPolygonify(i))
                        binPoly.PlotHatched(raster, g, New Pen(Color.Transparent, 0), Drawing2D.HatchStyle.LargeCheckerBoard, Color.Black, Nothing)
                    End If
                Next
            Else
                ' Without hatching, complete bins draw every point unclipped and partial bins clip
                ' each point to the raster. Bins with no item list are skipped.
                For Each bin In completeBins
                    If bin.Items IsNot Nothing Then
                        PlotPointsCompleteBin(raster, g, symbology, skipSubset, mask, bin)
                    End If
                Next

                For Each bin In partialBins
                    If bin.Items IsNot Nothing Then
                        PlotPointsPartialBin(raster, g, symbology, skipSubset, mask, bin)
                    End If
                Next
            End If
        Else

            ' Grid path: GetBinRange fills both lists, and each entry selects one list of point
            ' indexes in Bins.
            Dim binRows As List(Of Integer) = Nothing
            Dim binCols As List(Of Integer) = Nothing
            _pointSpatialIndex.GetBinRange(extent, binRows, binCols)

            Dim mask As Byte(,) = New Byte(raster.Rows - 1, raster.Cols - 1) {}

            ' Bins from binRows are drawn without a raster containment test.
            For Each row In binRows
                Dim binItems As List(Of Integer) = _pointSpatialIndex.Bins(row)

                For Each pointIdx In binItems
                    ' Enumerable.Contains defers to a collection's own Contains, so a HashSet skip
                    ' list keeps this check cheap.
                    If skipSubset IsNot Nothing AndAlso skipSubset.Contains(pointIdx) Then
                        Continue For
                    End If
                    Dim ptM As PointM = _pointM(pointIdx)
                    symbology.PointSymbol.TryPlotMasked(g, raster.Col(ptM.X), raster.Row(ptM.Y), mask)
                    someThingPlotted = True
                Next
            Next

            ' Bins from binCols are drawn only for points inside the raster.
            For Each col In binCols
                Dim binItems As List(Of Integer) = _pointSpatialIndex.Bins(col)
                For Each pointIdx In binItems
                    If skipSubset IsNot Nothing AndAlso skipSubset.Contains(pointIdx) Then
                        Continue For
                    End If
                    Dim ptM As PointM = _pointM(pointIdx)
                    If raster.Contains(ptM.X, ptM.Y) = True Then
                        symbology.PointSymbol.TryPlotMasked(g, raster.Col(ptM.X), raster.Row(ptM.Y), mask)
                        someThingPlotted = True
                    End If
                Next
            Next
        End If

        stw.Stop()

        Return someThingPlotted
    End Function

    ''' <summary>
    ''' Climbs from a hatched bin toward the root. While all four children of a parent count as
    ''' hatched, the parent is marked hatched and the climb continues. Otherwise the hatched
    ''' children are emitted as separate polygons. A bin with no parent is emitted as is.
    ''' </summary>
    Private Sub GetAllBinsToPolygonify(lastConsideredBin As Bin(Of Integer), binCheckStates As Dictionary(Of Bin(Of Integer), CheckState), consideredBins As HashSet(Of Bin(Of Integer)), binsToPolygonify As List(Of Bin(Of Integer)))
        Dim parentBin As Bin(Of Integer) = lastConsideredBin.Parent
        If parentBin Is Nothing Then
            binsToPolygonify.Add(lastConsideredBin)
            Return
        End If

        ' Seeded with a nonzero value so the loop runs at least once. Afterward it holds the
        ' number of children still unchecked.
        Dim nOfChildrenWeCheckedAndCross As Integer = 4
        While nOfChildrenWeCheckedAndCross <> 0
            ' This Where is lazy. Each Count or For Each below runs it again against the current
            ' dictionary, so states written by FindOutCheckStateForBin are seen on the next loop
            ' pass. A dummy hatched state counts as hatched for merging.
            Dim checkedAndCrossChildrenEnum As IEnumerable(Of Bin(Of Integer)) = parentBin.AllChildren().Where(Function(bin)
                                                                                                                   Dim state As CheckState = CheckState.NotChecked
                                                                                                                   binCheckStates.TryGetValue(bin, state) 'See if this bin has a value in the dictionary. If it does, it will be put into state.
                                                                                                                   If state = CheckState.CheckedAndCrossHatched OrElse state = CheckState.CheckedAndDummyCrossHatched Then
                                                                                                                       Return True
                                                                                                                   Else
                                                                                                                       Return False
                                                                                                                   End If
                                                                                                               End Function)

            ' With fewer than four hatched children, the parent cannot merge yet. Unchecked
            ' children are resolved first, and then the count is taken again.
            If checkedAndCrossChildrenEnum.Count() <> 4 Then
                Dim notYetCheckedChildrenEnum As IEnumerable(Of Bin(Of Integer)) = parentBin.AllChildren().Where(Function(bin)
                                                                                                                     Dim state As CheckState = CheckState.NotChecked
                                                                                                                     binCheckStates.TryGetValue(bin, state) 'See if this bin has a value in the dictionary. If it does, it will be put into state.
                                                                                                                     If state = CheckState.NotChecked Then
                                                                                                                         Return True
                                                                                                                     Else
                                                                                                                         Return False
                                                                                                                     End If
                                                                                                                 End Function)

                nOfChildrenWeCheckedAndCross = notYetCheckedChildrenEnum.Count()
                ' Every child is settled and at least one is not hatched. The hatched ones are
                ' emitted, the parent is marked not hatched, and the loop ends because the count
                ' is 0.
                If nOfChildrenWeCheckedAndCross = 0 Then
                    For Each checkedAndNot In checkedAndCrossChildrenEnum
                        If binCheckStates(checkedAndNot) = CheckState.CheckedAndCrossHatched Then
                            binsToPolygonify.Add(checkedAndNot)
                        End If
                    Next

                    binCheckStates(parentBin) = CheckState.CheckedAndNotCrossHatched
                Else
                    ' FindOutCheckStateForBin assigns a state to each child it is given, so the
                    ' next pass sees no unchecked children and ends in one of the two branches.
                    ' Example: three hatched and one unchecked leaf leads, on the second pass, to
                    ' the three hatched children being emitted.
                    For Each bin In notYetCheckedChildrenEnum
                        FindOutCheckStateForBin(bin, binCheckStates, consideredBins, binsToPolygonify)
                    Next
                End If
            Else
                ' All four children are hatched, so the parent replaces them. Leaf children are
                ' marked considered so the outer loop does not start a climb from them, and the
                ' climb continues one level up.
                binCheckStates(parentBin) = CheckState.CheckedAndCrossHatched
                For Each bin In checkedAndCrossChildrenEnum
                    If consideredBins.Contains(bin) = False AndAlso bin.IsLeafNode = True Then
                        consideredBins.Add(bin)
                    End If
                Next
                GetAllBinsToPolygonify(parentBin, binCheckStates, consideredBins, binsToPolygonify)
                Return
            End If
        End While
    End Sub

    ''' <summary>
    ''' Post-order resolution of an unchecked subtree. An inner node becomes hatched only when all
    ''' four children end up hatched. Otherwise it is marked not hatched and its hatched children
    ''' are emitted on their own.
    ''' </summary>
    Private Sub FindOutCheckStateForBin(bin As Bin(Of Integer), binCheckStates As Dictionary(Of Bin(Of Integer), CheckState), consideredBins As HashSet(Of Bin(Of Integer)), binsToPolygonify As List(Of Bin(Of Integer)))
        If bin.IsLeafNode = False Then
            FindOutCheckStateForBin(bin.FirstQuadrant, binCheckStates, consideredBins, binsToPolygonify)
            FindOutCheckStateForBin(bin.SecondQuadrant, binCheckStates, consideredBins, binsToPolygonify)
            FindOutCheckStateForBin(bin.ThirdQuadrant, binCheckStates, consideredBins, binsToPolygonify)
            FindOutCheckStateForBin(bin.FourthQuadrant, binCheckStates, consideredBins, binsToPolygonify)

            Dim checkedAndCrossedChildren As IEnumerable(Of Bin(Of Integer)) = bin.AllChildren().Where(Function(child)
                                                                                                           Dim state As CheckState = CheckState.NotChecked
                                                                                                           binCheckStates.TryGetValue(child, state) 'See if this bin has a value in the dictionary. If it does, it will be put into state.
                                                                                                           If state = CheckState.CheckedAndCrossHatched OrElse state = CheckState.CheckedAndDummyCrossHatched Then
                                                                                                               Return True
                                                                                                           Else
                                                                                                               Return False
                                                                                                           End If
                                                                                                       End Function)

            ' The lazy query is evaluated after the four recursive calls, so it sees the states
            ' they wrote.
            If checkedAndCrossedChildren.Count() = 4 Then
                binCheckStates(bin) = CheckState.CheckedAndCrossHatched
            Else
                binCheckStates(bin) = CheckState.CheckedAndNotCrossHatched
                For Each child In checkedAndCrossedChildren
                    If binCheckStates(child) = CheckState.CheckedAndCrossHatched Then
                        binsToPolygonify.Add(child)
                    End If
                Next
            End If
            Return
        Else
            ' An unchecked leaf was never reached by the density pass, so it is treated as not
            ' hatched. A leaf that already has a state keeps it.
            Dim state As CheckState = CheckState.NotChecked
            binCheckStates.TryGetValue(bin, state)
            If state = CheckState.NotChecked Then
                binCheckStates(bin) = CheckState.CheckedAndNotCrossHatched
            End If
            consideredBins.Add(bin)
            Return
        End If


    End Sub


    ''' <summary>
    ''' Decides one bin during the density pass: it either marks the bin for hatching or draws its
    ''' points through plotPointsFunc. Either way it records a state, so the bin is not evaluated
    ''' again. Bins with no item list get no state and return False.
    ''' </summary>
    Private Function PlotPointsAndCompileCrossHatchedBins(bin As Bin(Of Integer), raster As RasterM, g As IGraphics, symbology As Symbology, skipSubset As IEnumerable(Of Integer), perimeterPoly As Polygon, dt As DevelopmentTin, mask As Byte(,), crossHatchedBins As HashSet(Of Bin(Of Integer)), binCheckStates As Dictionary(Of Bin(Of Integer), CheckState), plotPointsFunc As Func(Of RasterM, IGraphics, Symbology, IEnumerable(Of Integer), Byte(,), Bin(Of Integer), Boolean)) As Boolean
        Dim anyPlonked As Boolean = False
        If bin.Items IsNot Nothing Then
            Dim binsArea As Double
            Dim binsPolygon As Polygon = Nothing
            ' Bin polygons are cached per bin, because computing one can involve clipping against
            ' the perimeter.
            If _qtLeafBinToPolygon.TryGetValue(bin, binsPolygon) = False Then
                binsPolygon = GetBinPolygon(perimeterPoly, dt, bin)
                _qtLeafBinToPolygon(bin) = binsPolygon
            End If

            ' Returns a density ratio, not an area, as computed by CalculateBinDensity.
            binsArea = CalculateBinDensity(raster, bin, binsPolygon)

            If binsArea >= DensityToDrawAsCrossHatch Then
                binCheckStates(bin) = CheckState.CheckedAndCrossHatched
                crossHatchedBins.Add(bin)
            ElseIf binsArea >= 0.025 Then
                ' Middle band, from 0.025 up to the hatch threshold: the bin is hatched only when
                ' its neighbourhood is dense as well. Example: a bin at 0.04 with neighbours at
                ' 0.06 and 0.02 averages 0.04, which is at least the bound, and has a dense
                ' neighbour, so it is hatched.
                Dim neighbors As List(Of Bin(Of Integer)) = _binsToNeighbors(bin)

                Dim numNeighbors As Integer = 0
                Dim avgDensity As Double = 0
                Dim thereIsADenseNeighbor As Boolean = False
                ' Only neighbours with items count toward the average. Their polygons are cached
                ' the same way as the bin's own.
                For i As Integer = 0 To neighbors.Count - 1
                    If neighbors(i).Items IsNot Nothing Then
                        numNeighbors += 1

                        Dim neighborPolygon As Polygon = Nothing
                        If _qtLeafBinToPolygon.TryGetValue(neighbors(i), neighborPolygon) = False Then
                            neighborPolygon = GetBinPolygon(perimeterPoly, dt, neighbors(i))
                            _qtLeafBinToPolygon(neighbors(i)) = neighborPolygon
                        End If
                        Dim neighborsArea As Double = CalculateBinDensity(raster, neighbors(i), neighborPolygon)

                        If neighborsArea >= DensityToDrawAsCrossHatch Then
                            thereIsADenseNeighbor = True
                        End If

                        avgDensity += neighborsArea
                    End If
                Next

                ' Both conditions are needed: an average just under 0.035 or more, and at least
                ' one neighbour over the hatch threshold. With no neighbours that have items, 0/0
                ' gives NaN and the comparison fails, so the points are drawn.
                If avgDensity / numNeighbors >= 0.034999999999999996 AndAlso thereIsADenseNeighbor <> False Then
                    binCheckStates(bin) = CheckState.CheckedAndCrossHatched
                    crossHatchedBins.Add(bin)
                Else
                    ' The bin's points are drawn but it is still recorded, as not hatched, so the
                    ' merge step treats it as settled.
                    anyPlonked = plotPointsFunc.Invoke(raster, g, symbology, skipSubset, mask, bin)
                    binCheckStates(bin) = CheckState.CheckedAndNotCrossHatched 'We still don't want to check it again because plonking was kind of expensive.
                End If
            Else 'The bin is so un-dense relative to the size of the bin that it's probably cheap to plot.
                anyPlonked = plotPointsFunc.Invoke(raster, g, symbology, skipSubset, mask, bin)
                binCheckStates(bin) = CheckState.CheckedAndNotCrossHatched 'We still don't want to check it again because plonking was kind of expensive.
            End If
        End If
        Return anyPlonked
    End Function

    ''' <summary>
    ''' Count times cell area over polygon area, which approximates the fraction of the bin that one
    ''' cell per point would cover. Example: 40 points, cell size 2 and area 4000 give 40*4/4000 =
    ''' 0.04. A zero area with points present gives positive infinity, which counts as dense.
    ''' </summary>
    Private Shared Function CalculateBinDensity(raster As RasterM, bin As Bin(Of Integer), binPolygon As Polygon) As Double
        Return bin.Items.Count * raster.CellSize * raster.CellSize / binPolygon.Area
    End Function

    ''' <summary>
    ''' Builds the bin square as a closed ring and reverses its winding.
    ''' </summary>
    Public Shared Function GetBinPolygon(perimeterPoly As Polygon, perimeterDevTin As DevelopmentTin, bin As Bin(Of Integer)) As Polygon
        Dim p As PointM = New PointM(bin.Center.X - bin.SideLen / 2, bin.Center.Y - bin.SideLen / 2)
        Dim q As PointM = New PointM(bin.Center.X + bin.SideLen / 2, bin.Center.Y - bin.SideLen / 2)
        Dim r As PointM = New PointM(bin.Center.X - bin.SideLen / 2, bin.Center.Y + bin.SideLen / 2)
        Dim s As PointM = New PointM(bin.Center.X + bin.SideLen / 2, bin.Center.Y + bin.SideLen / 2)

        ' The first corner is appended again to close the ring.
        Dim corners As PointMs = New PointMs
        corners.Add(q)
        corners.Add(s)
        corners.Add(r)
        corners.Add(p)
        corners.Add(q)

        Dim polyPoly As Polygon = New Polygon(corners)
        polyPoly = polyPoly.Reverse()
        ' Without a perimeter, or when all four corners lie inside the perimeter TIN, the plain
        ' square is returned, which avoids a polygon intersection.
        If perimeterPoly Is Nothing Then
            Return polyPoly
        ElseIf perimeterDevTin.ContainsPoint(p) AndAlso perimeterDevTin.ContainsPoint(q) AndAlso perimeterDevTin.ContainsPoint(r) AndAlso perimeterDevTin.ContainsPoint(s) Then
            Return polyPoly
        Else
            ' A square straddling the perimeter is clipped to it, using 1000 as the third
            ' argument. When the intersection returns Nothing, the unclipped square is kept.
            Dim pPoly As Polygon = GeoProcessing.IntersectPolygon(perimeterPoly, polyPoly, 1000)
            If pPoly IsNot Nothing Then
                polyPoly = pPoly
            End If

            Return polyPoly
        End If
    End Function

    ''' <summary>
    ''' Used for bins only partly inside the view, so each point is tested against the raster before
    ''' drawing.
    ''' </summary>
    Private Function PlotPointsPartialBin(raster As RasterM, g As IGraphics, symbology As Symbology, skipSubset As IEnumerable(Of Integer), mask As Byte(,), bin As Bin(Of Integer)) As Boolean
        Dim anyPlonked As Boolean = False
        For Each pointIdx In bin.Items
            If skipSubset IsNot Nothing AndAlso skipSubset.Contains(pointIdx) Then
                Continue For
            End If
            Dim ptM As PointM = _pointM(pointIdx)
            If raster.Contains(ptM.X, ptM.Y) = True Then
                symbology.PointSymbol.TryPlotMasked(g, raster.Col(ptM.X), raster.Row(ptM.Y), mask)
                anyPlonked = True
            End If
        Next
        Return anyPlonked
    End Function

    ''' <summary>
    ''' Used for bins fully inside the view, so raster containment is taken for granted and skipped.
    ''' </summary>
    Private Function PlotPointsCompleteBin(raster As RasterM, g As IGraphics, symbology As Symbology, skipSubset As IEnumerable(Of Integer), mask As Byte(,), bin As Bin(Of Integer)) As Boolean
        Dim anyPlonked As Boolean = False
        For Each pointIdx In bin.Items
            If skipSubset IsNot Nothing AndAlso skipSubset.Contains(pointIdx) Then
                Continue For
            End If
            Dim ptM As PointM = _pointM(pointIdx)
            symbology.PointSymbol.TryPlotMasked(g, raster.Col(ptM.X), raster.Row(ptM.Y), mask)
            anyPlonked = True
        Next
        Return anyPlonked
    End Function
#End Region

    ''' <summary>
    ''' Uses the unmasked Plot, unlike the indexed path. Points outside the raster are filtered
    ''' first, then points in the skip list.
    ''' </summary>
    Private Function PlotWithoutSpatialIndex(raster As RasterM, g As IGraphics, symbology As Symbology,
                                          Optional skipSubset As IEnumerable(Of Integer) = Nothing) As Boolean
        Dim someThingPlotted As Boolean = False

        For i As Integer = 0 To _pointM.Count - 1
            If raster.Contains(_pointM(i).X, _pointM(i).Y) = True Then
                If skipSubset IsNot Nothing AndAlso skipSubset.Contains(i) Then
                    Continue For
                End If
                symbology.PointSymbol.Plot(g,
                                   raster.Col(_pointM(i).X),
                                   raster.Row(_pointM(i).Y))
                someThingPlotted = True
            End If
        Next

        Return someThingPlotted
    End Function
    ''' <summary>
    ''' Subset indexes outside the buffer are ignored rather than throwing. Points outside the
    ''' raster are not drawn.
    ''' </summary>
    Private Function PlotSubsetWithoutSpatialIndex(raster As RasterM, g As IGraphics, symbology As Symbology,
                                          subset As IEnumerable(Of Integer)) As Boolean
        Dim someThingPlotted As Boolean = False

        For Each i As Integer In subset
            ' Guards bad indexes, so a subset built for a different set cannot raise an index
            ' error here.
            If i >= 0 AndAlso i < _pointM.Count Then
                If raster.Contains(_pointM(i).X, _pointM(i).Y) Then
                    symbology.PointSymbol.Plot(g,
                                       raster.Col(_pointM(i).X),
                                       raster.Row(_pointM(i).Y))
                    someThingPlotted = True
                End If
            End If
        Next

        Return someThingPlotted
    End Function

    ''' <summary>
    ''' Each point goes through transform before it is drawn. The method returns True whether or not
    ''' anything was visible.
    ''' </summary>
    Public Overridable Function PlotGraphicTransform(raster As RasterM, g As IGraphics, transform As Transform, symbology As Symbology) As Boolean
        'Plot each point as a graphic
        For i As Integer = 0 To Me.Count - 1
            Dim pt As PointM = Me.PointM(i)
            transform.TransformPointM(pt)
            pt.PlotGraphic(raster, g, symbology)
        Next
        Return True
    End Function
#End Region

#Region " Copy To "
    ''' <summary>
    ''' ReDim replaces both arrays, so whatever the caller passed is discarded. Z and M are not
    ''' copied, and an empty set yields two empty arrays.
    ''' </summary>
    Public Sub CopyTo(ByRef x() As Double, ByRef y() As Double)
        ReDim x(Count - 1)
        ReDim y(Count - 1)
        For i As Integer = 0 To Count - 1
            Dim p As PointM = Me.PointM(i)
            x(i) = p.X
            y(i) = p.Y
        Next
    End Sub
#End Region

#Region " Generate Spatial Index "
    ''' <summary>
    ''' Generates a new Spatial Index (without affecting this object).
    ''' </summary>
    ''' <returns></returns>
    Friend Function GeneratePointSpatialIndex() As SpatialIndex(Of Integer)
        ' In quad tree mode, a separate grid index is built on every call and is not stored. A
        ' non-finite extent, as for an empty set, is replaced with the box from 0 to 1 in X and Y,
        ' in the same max, min, max, min order that GetExtentXY uses.
        If UsingQuadTree Then
            Dim bottomLeftToTopRight As Extent = ComputeExtent()
            If Not bottomLeftToTopRight.IsFinite Then
                bottomLeftToTopRight = New Extent(1, 0, 1, 0)
            End If
            Dim newSpatialIdx As New SpatialIndex(Of Integer)(bottomLeftToTopRight, 4096)
            For curIdx As Integer = 0 To _pointM.Count - 1
                newSpatialIdx.Add(_pointM(curIdx), curIdx)
            Next

            Return newSpatialIdx
        Else
            ' Grid mode returns the stored index itself, which is Nothing until EnsureSpatialIndex
            ' has built it.
            Return _pointSpatialIndex
        End If
    End Function
#End Region

#Region " IO "
    ''' <summary>
    ''' Each point is written with separatorCharacter between its own fields and
    ''' pointSeparatorCharacter between points. The comma form puts commas inside a point and spaces
    ''' between points; the tab form puts one point on each line.
    ''' </summary>
    Public Function ToCSString() As String
        Return ToSString(",", " ", "", "")
    End Function
    Public Function ToCSString(ByVal xyFormat As String, ByVal zmFormat As String) As String
        Return ToSString(",", " ", xyFormat, zmFormat)
    End Function
    Public Function ToSSString() As String
        Return ToSString(" ", " ", "", "")
    End Function
    Public Function ToSSString(ByVal xyFormat As String, ByVal zmFormat As String) As String
        Return ToSString(" ", " ", xyFormat, zmFormat)
    End Function
    Public Function ToTabSString() As String
        Return ToSString(vbTab, vbNewLine, "", "")
    End Function
    Protected Overridable Function ToSString(ByVal separatorCharacter As String, ByVal pointSeparatorCharacter As String, ByVal xyFormat As String, ByVal zmFormat As String) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To Count - 1
            sb.Append(_pointM(i).ToSString(separatorCharacter, xyFormat, zmFormat, True, True))
            ' The separator is written only between points, so the text does not end with a
            ' separator.
            If i < Count - 1 Then
                sb.Append(pointSeparatorCharacter)
            End If
        Next
        Return sb.ToString()
    End Function
    Public Sub ToImmediateWindow()
        For i As Integer = 0 To Count - 1
        Next
    End Sub
#End Region

#Region " NotImplemented "
    ''' <summary>
    ''' The editable view wraps this instance; a MultiPointEditable is created on each call.
    ''' </summary>
    Public Overrides Function GetMutableView() As Global.RasMapperLib.EditLayers.IEditableFeature
        Return New MultiPointEditable(Me)
    End Function
    ''' <summary>
    ''' The Set methods leave this instance unchanged. They build new points and construct a new
    ''' object of the same runtime type through reflection.
    ''' </summary>
    Public Overrides Function SetZAll(z As Double) As Global.RasMapperLib.Feature
        Dim newPointMs As PointMs = New PointMs()
        For i As Integer = 0 To PointMCount() - 1
            Dim ptm0 As PointM = PointM(i)
            newPointMs.Add(New PointM(ptm0.X, ptm0.Y, z, ptm0.M))
        Next

        ' GetConstructor finds only a public constructor taking PointMs. A derived class without
        ' one would get Nothing here, and Invoke would then fail.
        Return CType(Me.GetType().GetConstructor({GetType(PointMs)}).Invoke({newPointMs}), Feature)
    End Function
    Public Overrides Function SetMAll(m As Double) As Global.RasMapperLib.Feature
        Dim newPointMs As PointMs = New PointMs()
        For i As Integer = 0 To PointMCount() - 1
            Dim ptm0 As PointM = PointM(i)
            newPointMs.Add(New PointM(ptm0.X, ptm0.Y, ptm0.Z, m))
        Next

        Return CType(Me.GetType().GetConstructor({GetType(PointMs)}).Invoke({newPointMs}), Feature)
    End Function

    ''' <summary>
    ''' Both getters copy the points first and return one value per point in stored order.
    ''' </summary>
    Public Overrides Function GetZPerVertex() As System.Collections.Generic.IList(Of Double)
        Return CopyPoints().Select(Function(ptm) ptm.Z).ToList()
    End Function
    Public Overrides Function GetMPerVertex() As System.Collections.Generic.IList(Of Double)
        Return CopyPoints().Select(Function(ptm) ptm.M).ToList()
    End Function
    ''' <summary>
    ''' zs is read by position, so it needs at least Count entries; extra entries are ignored.
    ''' SetMPerVertex follows the same rule for ms.
    ''' </summary>
    Public Overrides Function SetZPerVertex(zs As System.Collections.Generic.IList(Of Double)) As Global.RasMapperLib.Feature
        Dim newPointMs As PointMs = New PointMs()
        For i As Integer = 0 To PointMCount() - 1
            Dim ptm0 As PointM = PointM(i)
            newPointMs.Add(New PointM(ptm0.X, ptm0.Y, zs(i), ptm0.M))
        Next

        Return CType(Me.GetType().GetConstructor({GetType(PointMs)}).Invoke({newPointMs}), Feature)
    End Function
    Public Overrides Function SetMPerVertex(ms As System.Collections.Generic.IList(Of Double)) As Global.RasMapperLib.Feature
        Dim newPointMs As PointMs = New PointMs()
        For i As Integer = 0 To PointMCount() - 1
            Dim ptm0 As PointM = PointM(i)
            newPointMs.Add(New PointM(ptm0.X, ptm0.Y, ptm0.Z, ms(i)))
        Next

        Return CType(Me.GetType().GetConstructor({GetType(PointMs)}).Invoke({newPointMs}), Feature)
    End Function
#End Region

    ''' <summary>
    ''' Cache from quad tree bin to its possibly clipped polygon. It is filled during hatched
    ''' plotting and cleared when the tree reports Dirty.
    ''' </summary>
    Protected _qtLeafBinToPolygon As Dictionary(Of Bin(Of Integer), Polygon) = New Dictionary(Of Bin(Of Integer), Polygon)
    ''' <summary>
    ''' Neighbour lists for each bin, taken from the quad tree when it reports Dirty. The middle
    ''' density band reads them.
    ''' </summary>
    Protected _binsToNeighbors As Dictionary(Of Bin(Of Integer), List(Of Bin(Of Integer))) = New Dictionary(Of Bin(Of Integer), List(Of Bin(Of Integer)))

    ''' <summary>
    ''' Per-bin result of the density pass and the merge. NotChecked is also the default that
    ''' TryGetValue leaves for bins with no entry.
    ''' </summary>
    Public Enum CheckState
        NotChecked
        CheckedAndCrossHatched
        CheckedAndNotCrossHatched
        CheckedAndDummyCrossHatched
    End Enum
End Class
