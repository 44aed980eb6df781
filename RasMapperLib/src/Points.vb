''' <summary>
''' Holds an ordered list of measured points as a feature, and keeps the index of the point holding
''' each X, Y, Z and M extreme, so extents and the Has-Z/Has-M flags are read from stored points
''' rather than rescanned. Every change to the backing list goes through PointDataChanged, which
''' recomputes those indexes and drops the lazily built spatial index, so any code that replaces or
''' edits _pointM must call it afterwards. Hit tests, extent selection and drawing scan every point
''' below SpatialIndexMinPointCount. Above it they build the spatial index on first use and examine
''' only the bins it returns.
''' </summary>
Public Class Points
    Inherits Feature
    Implements IPoints
    Implements IEnumerable(Of PointM)

    ''' <summary>
    ''' Leaves _pointM as Nothing and the extreme indexes at zero, so a derived class must assign
    ''' points and call PointDataChanged before Count, extents or plotting are used.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' A bare X, Y pair (Segment.Assign takes two of them).
    ''' </summary>
    Public Structure PointXY
        Public X As Double
        Public Y As Double
    End Structure

    Public Sub New(ByVal pointMs As PointMs)
        ' Sizing the array as Count - 1 gives a zero-length array for an empty PointMs, so the
        ' empty case needs no branch.
        Dim arr(pointMs.Count - 1) As PointM
        _pointM = arr
        pointMs.CopyTo(DirectCast(_pointM, PointM()))
        PointDataChanged()
    End Sub
    ''' <summary>
    ''' Copies the caller's points into a fresh array, so later changes to ptms do not reach this
    ''' feature.
    ''' </summary>
    Public Sub New(ByVal ptms As IList(Of PointM))
        Dim arr(ptms.Count - 1) As PointM
        _pointM = arr
        For i As Integer = 0 To ptms.Count - 1
            arr(i) = ptms.Item(i)
        Next

        PointDataChanged()
    End Sub

    Public Function CopyPointList() As List(Of PointM)
        ' Returns a separate List, so callers may edit it without touching the stored points or
        ' the cached extremes.
        Return _pointM.ToList
    End Function

    ''' <summary>
    ''' Starts from an empty feature and then swaps in the given list without copying it. The caller
    ''' must not edit points afterwards, because the extreme indexes and spatial index would then be
    ''' stale.
    ''' </summary>
    Public Shared Function FromBuffers(ByVal points As IList(Of PointM)) As Points
        Dim pts As New Points(New PointMs)
        pts.OverrideBuffersAndReinitialize(points)
        Return pts
    End Function

    Protected Sub OverrideBuffersAndReinitialize(ByVal points As IList(Of PointM))
        ' Stores the reference as given, whether it is an array or a list. The mutating helpers
        ' below check for a fixed-size array before removing.
        _pointM = points
        PointDataChanged()
    End Sub

    ''' <summary>
    ''' Must run after every change to _pointM. The spatial index is only set to Nothing here, and
    ''' EnsureSpatialIndex rebuilds it lazily. MaxMinIndexes writes indexes, not values, into the
    ''' eight fields. The Z and M pair read -1 when that dimension is absent, which HasZ, HasM and
    ''' ComputeExtent rely on.
    ''' </summary>
    Protected Overridable Sub PointDataChanged()
        _spatialIndex = Nothing
        PointMs.MaxMinIndexes(_pointM, _maxX, _minX, _maxY, _minY, _maxZ, _minZ, _maxM, _minM)
    End Sub

    'Private data member

    Protected _pointM As IList(Of PointM)
    ''' <summary>
    ''' Index into _pointM of the point with the largest X. MaxX returns NaN when it is negative or
    ''' the list is empty.
    ''' </summary>
    Protected _maxX As Integer
    Protected _minX As Integer
    Protected _maxY As Integer
    Protected _minY As Integer
    ''' <summary>
    ''' The Z and M index pairs use -1 to mean the points carry no such value.
    ''' </summary>
    Protected _maxZ As Integer
    Protected _minZ As Integer
    Protected _maxM As Integer
    Protected _minM As Integer

    ''' <summary>
    ''' One shared empty instance is handed out by NullPoints, so every caller gets the same object.
    ''' </summary>
    Private Shared _nullPoints As New Points(New PointMs)
    Public Shared Function NullPoints() As Points
        Return _nullPoints
    End Function

    Default Public ReadOnly Property Item(ByVal idx As Integer) As RasMapperLib.PointM
        Get
            Return _pointM(idx)
        End Get
    End Property

#Region " IEnumerable Implementation "

    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Iterator Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of RasMapperLib.PointM) Implements System.Collections.Generic.IEnumerable(Of RasMapperLib.PointM).GetEnumerator
        For Each pt In _pointM
            Yield pt
        Next
    End Function

#End Region

#Region " Computation "

    ''' <summary>
    ''' Plain mean of X and Y over all points, with Z and M dropped. For (0,0) and (2,4) it gives
    ''' (1,2). An empty list divides 0 by 0 and yields NaN for both coordinates.
    ''' </summary>
    Public Overrides Function Centroid() As PointM
        Dim x As Double
        Dim y As Double
        For i As Integer = 0 To _pointM.Count - 1
            x += _pointM(i).X
            y += _pointM(i).Y
        Next
        Return New PointM(x / _pointM.Count, y / _pointM.Count)
    End Function

    ''' <summary>
    ''' Feeds the whole point list into the running hash, so two features hash alike only if their
    ''' points do.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(ByVal hash As RasMapperLib.Utility.Hash)
        hash.Add(_pointM)
    End Sub

    ''' <summary>
    ''' Picks the extent shape from the -1 markers left by PointDataChanged. With _maxZ = -1 and
    ''' _maxM = 5, the points have M but no Z, so GetExtentXYM is used and the Z bounds are NaN.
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
        Return New Extent(MaxX, MinX, MaxY, MinY)
    End Function

    Private Function GetExtentXYZ() As Extent
        Return New Extent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ)
    End Function

    Private Function GetExtentXYM() As Extent
        Return New Extent(MaxX, MinX, MaxY, MinY, Double.NaN, Double.NaN, MaxM, MinM)
    End Function

    Private Function GetExtentXYZM() As Extent
        Return New Extent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxM, MinM)
    End Function

    Public ReadOnly Property X(ByVal index As Integer) As Double
        Get
            Return _pointM(index).X
        End Get
    End Property

    Public ReadOnly Property Y(ByVal index As Integer) As Double
        Get
            Return _pointM(index).Y
        End Get
    End Property

    Public ReadOnly Property Z(ByVal index As Integer) As Double
        Get
            Return _pointM(index).Z
        End Get
    End Property

    Public ReadOnly Property M(ByVal index As Integer) As Double
        Get
            Return _pointM(index).M
        End Get
    End Property

    ''' <summary>
    ''' Count comes from the overridable Count property, not directly from _pointM.
    ''' </summary>
    Public Function PointMCount() As Integer Implements IPoints.PointMCount
        Return Count
    End Function

    Public Function PointM(ByVal index As Integer) As RasMapperLib.PointM Implements IPoints.PointM
        Return _pointM(index)
    End Function

    Public Function FirstPointM() As RasMapperLib.PointM Implements IPoints.FirstPointM
        ' Throws on an empty list, because First and Last need at least one element.
        Return _pointM.First
    End Function

    Public Function LastPointM() As RasMapperLib.PointM Implements IPoints.LastPointM
        Return _pointM.Last
    End Function

    ''' <summary>
    ''' Returns a new PointMs filled with this feature's points, so the caller owns the copy.
    ''' </summary>
    Public Function CopyPoints() As PointMs
        Dim pointMs As New PointMs
        pointMs.AddRange(_pointM)
        Return pointMs
    End Function

    ''' <summary>
    ''' Each sortedIndexes entry is the position the inserted point takes in the result, paired by
    ''' order with insertPoints. A null argument is ignored, while unequal lengths throw. For
    ''' [A,B,C] with indexes [1,2] and inserts [X,Y], the loop adds A, reaches count 1 and adds X
    ''' then Y as one run, then adds B and C, giving [A,X,Y,B,C].
    ''' </summary>
    Protected Sub InsertPoints_InternalMutable(ByVal sortedIndexes As IList(Of Integer), ByVal insertPoints As IList(Of PointM))
        If sortedIndexes Is Nothing OrElse insertPoints Is Nothing Then Return
        If sortedIndexes.Count <> insertPoints.Count Then Throw New ArgumentException()
        If sortedIndexes.Count = 0 Then Return

        Dim pointMs As New PointMs(_pointM.Count + insertPoints.Count)
        Dim newIndex As Integer = 0
        For oldIndex As Integer = 0 To _pointM.Count - 1
            ' Compares against the length already built, so later indexes must already count the
            ' earlier inserts. For [A,B] with indexes [0,2], X goes before A, and Y lands at
            ' position 2 before B.
            If newIndex < sortedIndexes.Count AndAlso pointMs.Count = sortedIndexes(newIndex) Then
                Dim numInsert As Integer = pointMs.Count
                Do
                    pointMs.Add(insertPoints(newIndex))
                    newIndex += 1
                    numInsert += 1
                Loop While newIndex < sortedIndexes.Count AndAlso sortedIndexes(newIndex) = numInsert
            End If

            pointMs.Add(_pointM(oldIndex))
        Next

        ' Inserts not matched inside the loop, such as an index equal to or beyond the final
        ' length, are appended in order at the end.
        If newIndex < insertPoints.Count Then
            For j As Integer = newIndex To insertPoints.Count - 1
                pointMs.Add(insertPoints(j))
            Next
        End If

        _pointM = pointMs
        PointDataChanged()
    End Sub
    ''' <summary>
    ''' InsertRange hands the combined list back through newPoints. A Nothing result becomes an
    ''' empty list, so _pointM is never left as Nothing.
    ''' </summary>
    Protected Sub InsertPoints_InternalMutable(ByVal startIdx As Integer, ByVal points As IList(Of PointM))
        If points.Count = 0 Then Return

        Dim newPoints As List(Of PointM) = Nothing
        _pointM.InsertRange(newPoints, startIdx, points)

        If newPoints Is Nothing Then
            _pointM = New List(Of PointM)()
        Else
            _pointM = newPoints
        End If

        PointDataChanged()
    End Sub

    Protected Sub DeletePoints_InternalMutable(ByVal indexes As IList(Of Integer))
        ' Marks doomed positions in a bit array first, so duplicate or unordered indexes remove
        ' each point at most once.
        Dim deleteBits As New ByteBitArray(Me.Count)
        For Each index As Integer In indexes
            deleteBits(index) = True
        Next

        ' A fixed-size array cannot take RemoveAt, so it is copied into a List before removal.
        If TypeOf _pointM Is PointM() Then _pointM = New List(Of PointM)(_pointM)
        ' Removes from the end backwards, so the positions still to be checked do not shift as
        ' items are removed.
        For i = _pointM.Count - 1 To 0 Step -1
            If deleteBits(i) Then
                _pointM.RemoveAt(i)
            End If
        Next

        PointDataChanged()
    End Sub
    Protected Sub DeletePoints_InternalMutable(ByVal start As Integer, ByVal count As Integer)
        Dim newPoints As New List(Of PointM)
        ' RemoveRange returns the shortened list through newPoints, which replaces _pointM.
        ' Nothing is again turned into an empty list.
        _pointM.RemoveRange(newPoints, start, count)

        If newPoints Is Nothing Then
            _pointM = New List(Of PointM)()
        Else
            _pointM = newPoints
        End If

        PointDataChanged()
    End Sub

    ''' <summary>
    ''' Appends to the given collection rather than clearing it, so existing items in pointMs stay
    ''' in front.
    ''' </summary>
    Public Sub CopyTo(ByVal pointMs As PointMs)
        pointMs.AddRange(_pointM)
    End Sub

    ''' <summary>
    ''' Appends last point first, giving the reversed order after whatever pointMs already holds.
    ''' </summary>
    Public Sub CopyToReverse(ByVal pointMs As PointMs)
        For i As Integer = _pointM.Count - 1 To 0 Step -1
            pointMs.Add(_pointM(i))
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return "Points" & PointLabel(HasZ, HasM)
    End Function

    ''' <summary>
    ''' Text is built point by point and stops only after the length passes 128. The result can
    ''' therefore run past 128 characters by one point's text, and always ends with ", " when any
    ''' point was written.
    ''' </summary>
    Public Overrides ReadOnly Property SummaryText() As String
        Get
            Const maxLength As Integer = 128
            Dim s As String = ""
            For i As Integer = 0 To Me.Count - 1
                s &= _pointM(i).X.ToString & "," & _pointM(i).Y.ToString
                If HasZ Then
                    s &= "," & _pointM(i).Z.ToString
                End If
                If HasM Then
                    s &= "," & _pointM(i).M.ToString
                End If
                s &= ", "
                If s.Length > maxLength Then Exit For
            Next
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Only another Points, including a derived type, can match. It must have the same count and
    ''' matching XY point by point in the same order, so a reversed copy is not equal.
    ''' </summary>
    Public Overrides Function EqualXY(ByVal feature As Feature) As Boolean
        If TypeOf feature Is Points Then
            Dim points As Points = DirectCast(feature, Points)
            If points.Count <> _pointM.Count Then Return False
            For i As Integer = 0 To _pointM.Count - 1
                If _pointM(i).EqualXY(points.PointM(i)) = False Then Return False
            Next
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Spatial Index"

    ''' <summary>
    ''' Below this count, hit tests and drawing scan every point. At or above it they go through the
    ''' spatial index.
    ''' </summary>
    Public Const SpatialIndexMinPointCount As Integer = 1000

    Protected _spatialIndex As SpatialIndex(Of Integer) = Nothing

    ''' <summary>
    ''' Builds the index over the current extent, with each point's position in _pointM as its
    ''' payload. An empty feature keeps the index as Nothing. PointDataChanged resets it, so the
    ''' next call rebuilds it for edited points.
    ''' </summary>
    Public Overridable Sub EnsureSpatialIndex()
        If _spatialIndex Is Nothing AndAlso Me.Count > 0 Then
            Dim sw = Stopwatch.StartNew
            _spatialIndex = New SpatialIndex(Of Integer)(Me.ComputeExtent, 64 * 64)
            For i As Integer = 0 To _pointM.Count - 1
                _spatialIndex.Add(_pointM(i), i)
            Next
            sw.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty feature, because EnsureSpatialIndex builds nothing then.
    ''' </summary>
    Public Function GetPointSpatialIndex() As SpatialIndex(Of Integer)
        EnsureSpatialIndex()
        Return _spatialIndex
    End Function


#End Region

#Region "Graphics"

    Public Overrides ReadOnly Property UsesPointSymbol As Boolean = True
    Public Overrides ReadOnly Property UsesPen As Boolean = False
    Public Overrides ReadOnly Property UsesBrush As Boolean = False
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean = False

    ''' <summary>
    ''' Returns True at the first point within nearDistance. Index candidates are still checked with
    ''' CloseTo, so only real matches count.
    ''' </summary>
    Public Overrides Function SpatialSelect(ByVal pointM As PointM, ByVal nearDistance As Double) As Boolean
        If _pointM.Count < SpatialIndexMinPointCount Then
            For i As Integer = 0 To _pointM.Count - 1
                If pointM.CloseTo(_pointM(i), nearDistance) Then
                    Return True
                End If
            Next
        Else
            EnsureSpatialIndex()
            ' Coordinates are taken from the query point's X and Y; Z and M play no part in
            ' choosing candidates.
            Dim indexes As List(Of Integer) = _spatialIndex.GetElements(pointM.X, pointM.Y, nearDistance, True)
            For Each index As Integer In indexes
                If pointM.CloseTo(_pointM(index), nearDistance) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same split as the point test: a linear scan below the threshold, otherwise only indexed
    ''' candidates checked with Extent.Contains.
    ''' </summary>
    Public Overridable Overloads Function SpatialSelect(ByVal extent As Extent) As Boolean
        If _pointM.Count < SpatialIndexMinPointCount Then
            For i As Integer = 0 To _pointM.Count - 1
                If extent.Contains(_pointM(i)) Then
                    Return True
                End If
            Next
        Else
            EnsureSpatialIndex()
            Dim indexes As List(Of Integer) = _spatialIndex.GetElements(extent, True)
            For Each index As Integer In indexes
                If extent.Contains(_pointM(index)) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Linear scan on every call, without the spatial index. Ties keep the lower index because the
    ''' test is strict. An empty list returns 0 with distance left at Double.MaxValue, so callers
    ''' should check the distance before using the index.
    ''' </summary>
    Public Function NearestPointIndex(ByVal pointM As PointM, ByRef distance As Double) As Integer
        Dim index As Integer = 0
        distance = Double.MaxValue
        For i As Integer = 0 To _pointM.Count - 1
            Dim pm As PointM = _pointM(i)
            Dim d As Double = pm.DistanceTo(pointM)
            If d < distance Then
                index = i
                distance = d
            End If
        Next
        Return index
    End Function

    ''' <summary>
    ''' Point indexes, not coordinates, go into workingSelectedSet. SelectNew clears it first, then
    ''' acts like Append.
    ''' </summary>
    Public Sub SelectPoints(ByVal withinExtent As Extent, ByVal selectionMode As RasMapperLib.SelectionMode, ByVal selectionRange As RasMapperLib.SelectionRange, ByVal workingSelectedSet As SelectedFeature)
        If selectionMode = RasMapperLib.SelectionMode.SelectNew Then
            workingSelectedSet.ClearSelection()
        End If
        workingSelectedSet.OpenFeature()

        Dim indexes As IList(Of Integer) = Nothing
        If _pointM.Count < SpatialIndexMinPointCount Then
            ' Below the threshold every index is a candidate, and the Contains test below does the
            ' filtering.
            indexes = Enumerable.Range(0, _pointM.Count).ToList()
        Else
            EnsureSpatialIndex()
            indexes = _spatialIndex.GetElements(withinExtent, True)
        End If

        If selectionMode = RasMapperLib.SelectionMode.SelectNew OrElse selectionMode = RasMapperLib.SelectionMode.Append Then
            For Each idx As Integer In indexes
                If withinExtent.Contains(_pointM(idx)) Then
                    workingSelectedSet.SelectPoint(idx)
                    ' SelectSingle stops at the first contained point, and only in the SelectNew
                    ' and Append modes. Deselect and Toggle always process every contained point.
                    If selectionRange = RasMapperLib.SelectionRange.SelectSingle Then
                        Return
                    End If
                End If
            Next
        ElseIf selectionMode = RasMapperLib.SelectionMode.Deselect Then
            For Each idx As Integer In indexes
                If withinExtent.Contains(_pointM(idx)) Then
                    workingSelectedSet.RemovePoint(idx)
                End If
            Next
        ElseIf selectionMode = RasMapperLib.SelectionMode.Toggle Then
            For Each idx As Integer In indexes
                If withinExtent.Contains(_pointM(idx)) Then
                    workingSelectedSet.TogglePoint(idx)
                End If
            Next
        End If
    End Sub

    Public Function SelectPoints(ByVal withinExtent As Extent, ByVal selectionRange As RasMapperLib.SelectionRange) As SelectedFeature
        ' Wraps the general overload with a fresh, already opened SelectedFeature in SelectNew
        ' mode.
        Dim sf As New SelectedFeature(0)
        sf.OpenFeature()
        SelectPoints(withinExtent, RasMapperLib.SelectionMode.SelectNew, selectionRange, sf)
        Return sf
    End Function

    Public Function SelectPoints(ByVal pt As PointM, ByVal radius As Double, ByVal selectionRange As RasMapperLib.SelectionRange) As SelectedFeature
        ' Builds an extent from the radius around pt, so membership is decided by Extent.Contains,
        ' not by distance from pt.
        Dim withinExtent As New Extent(pt, radius, radius)
        Dim sf As New SelectedFeature(0)
        sf.OpenFeature()
        SelectPoints(withinExtent, RasMapperLib.SelectionMode.SelectNew, selectionRange, sf)
        Return sf
    End Function

    Public Overrides Function LabelPoint(ByVal layer As FeatureLayer) As PointM
        If _pointM.Count > 0 Then
            Return _pointM.First
        Else
            ' An empty feature yields a point at Double.MinValue in both coordinates rather than
            ' throwing.
            Return New PointM(Double.MinValue, Double.MinValue)
        End If
    End Function

    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            ' Relies on PointDataChanged leaving _minZ at -1 when no point carries Z. HasM reads
            ' _minM the same way.
            Return _minZ > -1
        End Get
    End Property

    Public Overrides ReadOnly Property HasM As Boolean
        Get
            Return _minM > -1
        End Get
    End Property

    Public Overrides ReadOnly Property MaxX As Double
        Get
            If Count = 0 OrElse _maxX < 0 Then
                Return Double.NaN
            Else
                ' Reads the coordinate from the point at the stored extreme index, so the value
                ' tracks the list only while the indexes are current.
                Return _pointM(_maxX).X
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MinX As Double
        Get
            If Count = 0 OrElse _minX < 0 Then
                Return Double.NaN
            Else
                Return _pointM(_minX).X
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MaxY As Double
        Get
            If Count = 0 OrElse _maxY < 0 Then
                Return Double.NaN
            Else
                Return _pointM(_maxY).Y
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MinY As Double
        Get
            If Count = 0 OrElse _minY < 0 Then
                Return Double.NaN
            Else
                Return _pointM(_minY).Y
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MaxZ As Double
        Get
            If HasZ Then
                Return _pointM(_maxZ).Z
            Else
                Return Double.NaN
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MinZ As Double
        Get
            If HasZ Then
                Return _pointM(_minZ).Z
            Else
                Return Double.NaN
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MaxM As Double
        Get
            If HasM Then
                Return _pointM(_maxM).M
            Else
                Return Double.NaN
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MinM As Double
        Get
            If HasM Then
                Return _pointM(_minM).M
            Else
                Return Double.NaN
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            ' XY bounds count as defined only when the X index was set and the Y maximum is a
            ' number.
            If _maxX = -1 Then
                Return False
            ElseIf Double.IsNaN(MaxY) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Sub WriteExtentsToImmediateWindow()
    End Sub

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _pointM.Count
        End Get
    End Property

    Public Overrides Function PlotFeature(ByVal plot As Plot, ByVal g As System.Drawing.Graphics, ByVal symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        Return PlotGraphic(plot.Raster, g, symbology)
    End Function

    ''' <summary>
    ''' Draws every point in view except those listed in subset. Large features use the spatial
    ''' index.
    ''' </summary>
    Public Function PlotWithoutSubset(ByVal plot As Plot, ByVal g As System.Drawing.Graphics, ByVal symbology As Symbology, subset As IEnumerable(Of Integer)) As Boolean
        If _pointM.Count < SpatialIndexMinPointCount Then
            Return PlotWithoutSpatialIndex(plot.Raster, g, symbology, subset)
        Else
            EnsureSpatialIndex()
            Return PlotWithSpatialIndex(plot.Raster, g, symbology, subset)
        End If
    End Function

    ''' <summary>
    ''' Chooses the drawing path by point count. A spatially indexed draw can return False when too
    ''' many points are in view.
    ''' </summary>
    Public Overrides Function PlotGraphic(ByVal raster As RasterM, ByVal g As System.Drawing.Graphics, ByVal symbology As Symbology) As Boolean
        If _pointM.Count < SpatialIndexMinPointCount Then
            Return PlotWithoutSpatialIndex(raster, g, symbology)
        Else
            EnsureSpatialIndex()
            Return PlotWithSpatialIndex(raster, g, symbology)
        End If
    End Function

    ''' <summary>
    ''' Always draws only the listed indexes by direct lookup, whatever the point count.
    ''' </summary>
    Public Overridable Function PlotSubset(ByVal plot As Plot, ByVal g As System.Drawing.Graphics, ByVal symbology As Symbology, subset As IEnumerable(Of Integer)) As Boolean
        Return PlotSubsetWithoutSpatialIndex(plot.Raster, g, symbology, subset)
    End Function

    Private Function PlotWithSpatialIndex(ByVal raster As RasterM, ByVal g As System.Drawing.Graphics, ByVal symbology As Symbology, Optional skipSubset As IEnumerable(Of Integer) = Nothing) As Boolean
        Dim sw = Stopwatch.StartNew
        Dim plotted As Boolean = False

        ' Both lists are filled by GetBinRange: bins wholly inside the raster extent and bins
        ' crossing its edge.
        Dim containedBins As List(Of Integer) = Nothing
        Dim boundaryBins As List(Of Integer) = Nothing
        Dim rasterExtent As Extent = raster.ComputeExtent()
        _spatialIndex.GetBinRange(rasterExtent, containedBins, boundaryBins)

        ' too many points in the plot region:
        If containedBins.Sum(Function(b) _spatialIndex.Bins(b).Count) > 40000 Then
            Return False
        End If

        Dim pointIndexes As New List(Of Integer)()

        ' Points in fully contained bins need no position test. Each one still costs a Contains
        ' lookup in skipSubset when a skip list is given.
        For Each binIndex As Integer In containedBins
            Dim bin As List(Of Integer) = _spatialIndex.Bins(binIndex)
            For Each index As Integer In bin
                If skipSubset Is Nothing OrElse (Not skipSubset.Contains(index)) Then
                    pointIndexes.Add(index)
                End If
            Next
        Next

        ' check individual points in boundary bins for whether they're contained in raster:
        For Each binIndex As Integer In boundaryBins
            Dim bin As List(Of Integer) = _spatialIndex.Bins(binIndex)
            For Each index As Integer In bin
                If skipSubset Is Nothing OrElse (Not skipSubset.Contains(index)) Then
                    Dim pt As PointM = _pointM(index)
                    If raster.Contains(pt.X, pt.Y) Then
                        pointIndexes.Add(index)
                    End If
                End If
            Next
        Next

        ' too many points to draw:
        If pointIndexes.Count > 40000 Then
            Return False
        End If

        ' A per-pixel mask the size of the raster is passed to TryPlotMasked for every point.
        Dim pointMask(raster.Rows - 1, raster.Cols - 1) As Byte

        For Each idx As Integer In pointIndexes
            Dim pt As PointM = _pointM(idx)
            symbology.PointSymbol.TryPlotMasked(g, raster.Col(pt.X), raster.Row(pt.Y), pointMask)
            plotted = True
        Next
        sw.Stop()
        Return plotted
    End Function

    Private Function PlotWithoutSpatialIndex(ByVal raster As RasterM, ByVal g As System.Drawing.Graphics, ByVal symbology As Symbology, Optional skipSubset As IEnumerable(Of Integer) = Nothing) As Boolean
        Dim plotted As Boolean = False
        For i As Integer = 0 To _pointM.Count - 1
            ' Tests every point against the raster before drawing, so the cost grows with the full
            ' count, not with the visible count.
            If raster.Contains(_pointM(i).X, _pointM(i).Y) Then
                If skipSubset Is Nothing OrElse (Not skipSubset.Contains(i)) Then
                    symbology.PointSymbol.Plot(g, raster.Col(_pointM(i).X), raster.Row(_pointM(i).Y))
                    plotted = True
                End If
            End If
        Next
        Return plotted
    End Function

    Private Function PlotSubsetWithoutSpatialIndex(ByVal raster As RasterM, ByVal g As System.Drawing.Graphics, ByVal symbology As Symbology, subset As IEnumerable(Of Integer)) As Boolean
        Dim plotted As Boolean = False
        For Each index As Integer In subset
            ' Indexes outside 0 to Count - 1 are skipped silently instead of throwing.
            If index >= 0 AndAlso index < _pointM.Count AndAlso raster.Contains(_pointM(index).X, _pointM(index).Y) Then
                symbology.PointSymbol.Plot(g, raster.Col(_pointM(index).X), raster.Row(_pointM(index).Y))
                plotted = True
            End If
        Next
        Return plotted
    End Function

    ''' <summary>
    ''' Each point goes through the transform before it is drawn on its own. The function returns
    ''' True even when the feature has no points.
    ''' </summary>
    Public Overridable Function PlotGraphicTransform(ByVal raster As RasterM, ByVal g As System.Drawing.Graphics, ByVal transform As Transform, ByVal symbology As Symbology) As Boolean
        For pointIdx As Integer = 0 To Me.Count - 1
            Dim tmpPt As RasMapperLib.PointM = Me.PointM(pointIdx)
            transform.TransformPointM(tmpPt)
            tmpPt.PlotGraphic(raster, g, symbology)
        Next
        Return True
    End Function

    ''' <summary>
    ''' The arrays are replaced, not filled: ReDim gives the caller's variables new arrays of Count
    ''' length, zero-length when empty.
    ''' </summary>
    Public Sub CopyTo(ByRef x() As Double, ByRef y() As Double)
        ReDim x(Me.Count - 1)
        ReDim y(Me.Count - 1)
        For i As Integer = 0 To Me.Count - 1
            Dim pt = Me.PointM(i)
            x(i) = pt.X
            y(i) = pt.Y
        Next
    End Sub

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
        ' Tab between values and a line break between points puts one point per line.
        Return ToSString(vbTab, vbCrLf, "", "")
    End Function
    ''' <summary>
    ''' Joins each point's own text with pointSeparatorCharacter between points only, so there is no
    ''' trailing separator.
    ''' </summary>
    Protected Overridable Function ToSString(ByVal separatorCharacter As String, ByVal pointSeparatorCharacter As String, ByVal xyFormat As String, ByVal zmFormat As String) As String
        Dim b As New System.Text.StringBuilder
        For ptIdx As Integer = 0 To Me.Count - 1
            b.Append(_pointM(ptIdx).ToSString(separatorCharacter, xyFormat, zmFormat, True, True))
            If ptIdx < Me.Count - 1 Then
                b.Append(pointSeparatorCharacter)
            End If
        Next
        Return b.ToString
    End Function

    Public Sub ToImmediateWindow()
        For i As Integer = 0 To Me.Count - 1
        Next
    End Sub

    Public Overrides Function GetMutableView() As RasMapperLib.EditLayers.IEditableFeature
        ' Editing goes through a separate PointsEditable wrapper around this instance, not through
        ' this class directly.
        Return New PointsEditable(Me)
    End Function

    Public Overrides Function AvailablePlotOptions(ByVal debugMode As Boolean) As List(Of PlotOption)
        Return GetAvailablePlotOptions(debugMode)
    End Function

    Public Shared Function GetAvailablePlotOptions(ByVal debugMode As Boolean) As List(Of PlotOption)
        ' Returns a new empty list on each call, whatever debugMode is.
        Return New List(Of PlotOption)()
    End Function

#End Region

End Class
