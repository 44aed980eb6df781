' Keeps a MultiPoint's point list editable while holding a cached extent and a spatial index in
' step with it. Single-point edits change the list, call PointDataChanged to drop the cached
' extent, then ask EnsureSpatialIndex whether it had to build the index; only an index that
' already existed is patched in place, by removing, reinserting and shifting quad tree keys, which
' are list positions. When an edit touches too large a share of the points, RefreshSpatialIndex
' rebuilds the index instead. Save hands the edited points back as a plain MultiPoint.
Imports Geospatial

Public Class MultiPointEditable
    Inherits MultiPoint
    Implements EditLayers.IEditableFeature

    ''' <summary>
    ''' Cached bounding extent; Nothing marks it stale, and ComputeExtent rebuilds it on the next
    ''' request.
    ''' </summary>
    Private _extent As Extent

    Sub New(points As MultiPoint)
        MyBase.New()
        _pointM = points.CopyPointList()
        ' Building the index right after the points are in place lets later edits patch it instead
        ' of building it.
        EnsureSpatialIndex()
    End Sub

    Sub New(pms As PointMs)
        MyBase.New()
        _pointM = New PointMs()
        pms.CopyTo(_pointM)
        EnsureSpatialIndex()
        PointDataChanged()
    End Sub

    'If an inheriting class has some pre-processing to do, it simply needs to overload this one method
    'Processing stats that need to be updated can be appended to this list
    'Instances of the quad tree for spatial searching should also be updated here

    Protected Overrides Sub PointDataChanged()
        ' Base class state is updated before the extent cache is cleared; ComputeExtent then
        ' recomputes the extent lazily.
        MyBase.PointDataChanged()
        _extent = Nothing
    End Sub

    ''' <summary>
    ''' Discards whichever index kind is in use and builds it again from the current list.
    ''' </summary>
    Private Sub RefreshSpatialIndex()
        If UsingQuadTree Then
            _pointQuadTree = Nothing
        Else
            _pointSpatialIndex = Nothing
        End If
        EnsureSpatialIndex()
    End Sub

    Public Overrides Function ComputeExtent() As Extent
        If _extent Is Nothing Then
            _extent = New Extent(_pointM)
        End If
        Return _extent
    End Function

    Public Overrides Function ToString() As String
        ' The text is "PointsEditable" followed by the suffix PointLabel gives for the Z and M
        ' flags.
        Return "PointsEditable" & PointLabel(HasZ, HasM)
    End Function

    Public Sub Add(ptm As PointM)
        ' Passing index = Count means InsertPoint sees index = Count - 1 after the insert, so it
        ' adds one quad tree entry and shifts no keys.
        InsertPoint(ptm, Me.Count)
    End Sub

    Private Function IEditableFeature_Save() As Feature Implements EditLayers.IEditableFeature.Save
        Return Save()
    End Function

    ''' <summary>
    ''' IEditableFeature_Save above returns this same MultiPoint through the interface as a Feature.
    ''' </summary>
    Public Function Save() As MultiPoint
        Return New MultiPoint(_pointM)
    End Function

    Public Sub TransformFeature(transformer As Transform) Implements EditLayers.IEditableFeature.TransformFeature
        ' Every point moves, so the whole index is rebuilt afterward rather than patched point by
        ' point.
        For i = 0 To _pointM.Count - 1
            transformer.TransformPointM(_pointM(i))
        Next
        PointDataChanged()
        RefreshSpatialIndex()
    End Sub

    Public Sub TransformPoint(transformer As Transform, index As Integer) Implements EditLayers.IEditableFeature.TransformPoint
        ' The point read before the transform locates the old quad tree entry; the key stays index
        ' because list order does not change.
        Dim old = _pointM(index)
        transformer.TransformPointM(_pointM(index))
        Dim newpt = _pointM(index)
        PointDataChanged()
        If Not EnsureSpatialIndex() Then
            _pointQuadTree.RemoveCoordinate(old.X, old.Y, 0.00001)
            _pointQuadTree.Insert(newpt.X, newpt.Y, index)
        End If
    End Sub

    Public Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer)) Implements EditLayers.IEditableFeature.TransFormPoints
        Dim olds(indexes.Count - 1) As PointM
        Dim newpts(indexes.Count - 1) As PointM
        ' olds and newpts follow the order of indexes so the patch loop below pairs each removal
        ' with its reinsertion.
        For i = 0 To indexes.Count - 1
            Dim idx = indexes(i)
            olds(i) = _pointM(idx)
            transformer.TransformPointM(_pointM(idx))
            newpts(i) = _pointM(idx)
        Next
        PointDataChanged()
        ' As in TransformPoint, a True result means the index was just built from the moved
        ' points, so only an index that already existed is patched, in the order the points moved.
        If Not EnsureSpatialIndex() Then
            For i = 0 To indexes.Count - 1
                _pointQuadTree.RemoveCoordinate(olds(i).X, olds(i).Y, 0.00001)
                _pointQuadTree.Insert(newpts(i).X, newpts(i).Y, indexes(i))
            Next
        End If
    End Sub

    Public Sub InsertPoint(point As PointM, index As Integer) Implements EditLayers.IEditableFeature.InsertPoint
        _pointM.Insert(index, point)
        PointDataChanged()
        If Not EnsureSpatialIndex() Then
            ' index < Count - 1 means the point went ahead of existing points, so keys at or after
            ' index must move up by one.
            If index < Count - 1 Then
                ' Count is taken after the insert; 1 / (Count + 1) < 0.000123 holds once Count
                ' reaches 8130. Count 10000 gives about 0.0001 and shifts keys; Count 5000 gives
                ' about 0.0002 and rebuilds.
                If 1 / (_pointM.Count + 1) < 0.000123 Then
                    ' Keys shift before the new key goes in, so the new entry is not shifted
                    ' itself.
                    _pointQuadTree.ModifyKeysParallel(Function(oldidx) If(oldidx >= index, oldidx + 1, oldidx))
                    _pointQuadTree.Insert(point.X, point.Y, index)
                Else
                    RefreshSpatialIndex()
                End If
            ElseIf index = Count - 1 Then
                _pointQuadTree.Insert(point.X, point.Y, index)
            End If
        End If
    End Sub


    Public Sub InsertPoints(startIdx As Integer, points As IList(Of PointM)) Implements EditLayers.IEditableFeature.InsertPoints
        InsertPoints_InternalMutable(startIdx, points)
        If Not EnsureSpatialIndex() Then
            ' Count - points.Count is the old length n. This branch covers starts below n - 1; a
            ' start of exactly n - 1 falls through to the final rebuild.
            If startIdx < Count - points.Count - 1 Then
                ' Ratio of new to old points: 1 into 10000 gives 0.0001 and patches, 2 into 10000
                ' gives 0.0002 and rebuilds.
                If points.Count / (_pointM.Count - points.Count) < 0.000123 Then
                    For i = 0 To points.Count - 1
                        Dim i2 = i 'Copy over capture variable in closure
                        ' After all passes, old keys from startIdx on have moved up by
                        ' points.Count and the new points hold startIdx through startIdx +
                        ' points.Count - 1.
                        _pointQuadTree.ModifyKeysParallel(Function(oldidx) If(oldidx >= startIdx + i2, oldidx + 1, oldidx))
                        _pointQuadTree.Insert(points(i).X, points(i).Y, startIdx + i)
                    Next
                Else
                    RefreshSpatialIndex()
                End If
            ElseIf startIdx = Count - points.Count Then
                'Just adding to the end of the line
                For i = 0 To points.Count - 1
                    _pointQuadTree.Insert(points(i).X, points(i).Y, startIdx + i)
                Next
            Else
                RefreshSpatialIndex()
            End If
        End If
    End Sub

    Public Sub InsertPoints(sortedIndexes As IList(Of Integer), insertPoints As IList(Of PointM)) Implements EditLayers.IEditableFeature.InsertPoints
        InsertPoints_InternalMutable(sortedIndexes, insertPoints)
        ' Scattered insertion positions are not patched; the index is always rebuilt from the
        ' updated list.
        RefreshSpatialIndex()
    End Sub

    Public Sub SetPoint(idx As Integer, pt As PointM)
        ' The replaced point's coordinates find its entry; the new point keeps the same key
        ' because no other position moves.
        Dim oldpoint = _pointM(idx)
        _pointM(idx) = pt
        PointDataChanged()
        If Not EnsureSpatialIndex() Then
            _pointQuadTree.RemoveCoordinate(oldpoint.X, oldpoint.Y)
            _pointQuadTree.Insert(pt.X, pt.Y, idx)
        End If
    End Sub

    Public Sub DeletePoints(indexes As IList(Of Integer)) Implements EditLayers.IEditableFeature.DeletePoints
        Dim refreshNeeded = True
        ' The quad tree is patched before the list delete because the routine reads the doomed
        ' points' coordinates from _pointM.
        refreshNeeded = DeletePointsQuadTreeRoutine(indexes, refreshNeeded)

        DeletePoints_InternalMutable(indexes)
        If refreshNeeded Then RefreshSpatialIndex()
    End Sub

    Private Function DeletePointsQuadTreeRoutine(indexes As IList(Of Integer), refreshNeeded As Boolean) As Boolean
        If Not EnsureSpatialIndex() Then
            ' For example, 1 of 10000 points gives 0.0001 and patches; 2 of 10000 gives 0.0002 and
            ' leaves refreshNeeded True for a rebuild after the delete.
            If indexes.Count / _pointM.Count < 0.000123 Then
                refreshNeeded = False
                Dim tmpindexes = New List(Of Integer)(indexes) 'Need to make a copy, since we will be modifying the original
                For i = 0 To tmpindexes.Count - 1
                    Dim i2 = i 'Copy over capture variable in closure
                    ' Coordinates come from the original positions in indexes, since the list is
                    ' still unshortened, while the key must be the adjusted one in tmpindexes.
                    If Not _pointQuadTree.RemoveCoordinate(_pointM(indexes(i)).X, _pointM(indexes(i)).Y, tmpindexes(i)) Then Throw New Exception("Didn't find index " & tmpindexes(i).ToString & " to delete!")
                    _pointQuadTree.ModifyKeysParallel(Function(oldidx) If(oldidx >= tmpindexes(i2), oldidx - 1, oldidx)) 'We deleted index i, shift all after down 1, including ones we will delete later
                    ' For indexes {2, 5}, removing key 2 shifts old key 5 to 4, so the second pass
                    ' removes key 4 at the coordinates of _pointM(5).
                    For j = i + 1 To tmpindexes.Count - 1
                        If tmpindexes(j) >= tmpindexes(i) Then tmpindexes(j) -= 1
                    Next
                Next
            Else
                'Faster just to refresh all the indexes, do this outside
            End If
        Else
            'We already have rebuilt a spatial index, don't bother to refresh
            refreshNeeded = False
        End If
        Return refreshNeeded
    End Function


    Public Sub DeletePoints(start As Integer, count As Integer) Implements EditLayers.IEditableFeature.DeletePoints
        ' The range becomes an explicit index list so the same quad tree routine serves both
        ' overloads.
        Dim indexes As New List(Of Integer)
        For i = 0 To count - 1
            indexes.Add(start + i)
        Next
        Dim refreshNeeded = True
        refreshNeeded = DeletePointsQuadTreeRoutine(indexes, refreshNeeded)
        DeletePoints_InternalMutable(start, count)
        If refreshNeeded Then RefreshSpatialIndex()
    End Sub

    Public Overloads Function Point(index As Integer) As PointM Implements EditLayers.IEditableFeature.Point
        Return _pointM(index)
    End Function

    Public Overloads Function GetPoints(indices() As Integer) As PointM() Implements EditLayers.IEditableFeature.GetPoints
        ' The output keeps the order of indices, including repeats.
        Dim output(indices.Count - 1) As PointM
        For i = 0 To indices.Count - 1
            output(i) = _pointM(indices(i))
        Next
        Return output
    End Function


End Class
