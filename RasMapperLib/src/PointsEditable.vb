Imports RasMapperLib.EditLayers

Public Class PointsEditable
    Inherits Points
    Implements IEditableFeature

    Private _extent As Extent

    Public Sub New(points As Points)
        MyBase._pointM = points.CopyPointList()
        Me.EnsureSpatialIndex()
    End Sub

    Public Sub New(pms As PointMs)
        MyBase._pointM = New PointMs
        pms.CopyTo(MyBase._pointM)
        Me.EnsureSpatialIndex()
        Me.PointDataChanged()

    End Sub

    Protected Overrides Sub PointDataChanged()
        MyBase.PointDataChanged()
        ' Dropping the cached extent makes the next ComputeExtent call recompute it from the
        ' current points.
        Me._extent = Nothing
    End Sub

    Public Overrides Sub EnsureSpatialIndex()
        ' create spatial index for 2D features
        If _spatialIndex Is Nothing OrElse _spatialIndex.Bins.Count() > 8000 Then
            MyBase.EnsureSpatialIndex()
        End If
    End Sub

    Private Sub RefreshSpatialIndex()
        ' Clearing the index first forces the rebuild, since EnsureSpatialIndex keeps any existing
        ' index of 8000 bins or fewer.
        _spatialIndex = Nothing
        EnsureSpatialIndex()
    End Sub

    Public Overrides Function ComputeExtent() As Extent
        If _extent Is Nothing Then
            _extent = New Extent(_pointM)
        End If
        Return _extent
    End Function

    Public Overrides Function ToString() As String
        Return "PointsEditable" & MyBase.PointLabel(Me.HasZ, Me.HasM)
    End Function


#Region "Transformations, editing & other operations"

    Public Sub Add(ptm As PointM)
        InsertPoint(ptm, Me.Count)
    End Sub

    Private Function IEditableFeature_Save() As Feature Implements IEditableFeature.Save
        Return Save()
    End Function

    ''' <summary>
    ''' Creates a standard <c>Points</c> instance from the editable points. 
    ''' </summary>
    Public Function Save() As Points
        Return New Points(_pointM)
    End Function

    ''' <summary>
    ''' Transforms all vertices, using the specified transformer
    ''' </summary>
    Public Sub TransformFeature(transformer As Transform) Implements IEditableFeature.TransformFeature
        For i = 0 To _pointM.Count - 1
            transformer.TransformPointM(_pointM(i))
        Next
        PointDataChanged()
        RefreshSpatialIndex()
    End Sub

    ''' <summary>
    ''' Transforms the point at the specified index.
    ''' </summary>
    ''' <remarks>Spatial index is updated/rebuild as necessary.</remarks>
    Public Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer)) Implements IEditableFeature.TransFormPoints
        For Each index As Integer In indexes.Distinct()
            TransformPoint(transformer, index)
        Next
    End Sub

    Public Sub TransformPoint(transformer As Transform, index As Integer) Implements IEditableFeature.TransformPoint
        Dim oldPtm = _pointM(index)
        transformer.TransformPointM(_pointM(index))
        Dim newPtm = _pointM(index)

        PointDataChanged()

        ' update spatial index
        If (_spatialIndex IsNot Nothing AndAlso Not _spatialIndex.TryMoveWithResize(oldPtm, newPtm, index)) Then
            RefreshSpatialIndex()
        End If
    End Sub

    ''' <summary>
    ''' Inserts a point
    ''' </summary>
    Public Sub InsertPoint(point As PointM, index As Integer) Implements IEditableFeature.InsertPoint
        _pointM.Insert(index, point)
        PointDataChanged()

        ' update spatial index
        If _spatialIndex IsNot Nothing Then
            If index < Me.Count - 1 Then ' need to adjust point indexes for following points
                ' Shift keys before adding the new point so that only the points already at or
                ' after index move up by one. Count already includes the inserted point, so
                ' appending skips the shift. Example: inserting at 2 into 5 points turns keys 2..4
                ' into 3..5, then adds key 2.
                _spatialIndex.ModifyKeys(Function(idx) If(idx >= index, idx + 1, idx))
            End If
            If Not _spatialIndex.TryAddWithResize(point, index) Then
                RefreshSpatialIndex()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts a list of points, starting at the specified index
    ''' </summary>
    Public Sub InsertPoints(startIdx As Integer, points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        ' Bulk inserts rebuild the whole index rather than shifting keys for each point.
        InsertPoints_InternalMutable(startIdx, points)
        ' adjust spatial index
        RefreshSpatialIndex()
    End Sub

    ''' <summary>
    ''' Inserts a list of points, at the sorted indexes specified by <paramref name="sortedIndexes"/>.
    ''' </summary>
    ''' <param name="sortedIndexes">Sorted list of indexes at which points are inserted.</param>
    Public Sub InsertPoints(sortedIndexes As IList(Of Integer), insertPoints As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        InsertPoints_InternalMutable(sortedIndexes, insertPoints)
        RefreshSpatialIndex()
    End Sub

    Public Sub SetPoint(idx As Integer, pt As PointM)
        Me._pointM(idx) = pt
        PointDataChanged()
    End Sub

    Public Sub DeletePoints(indexes As IList(Of Integer)) Implements IEditableFeature.DeletePoints
        DeletePoints_InternalMutable(indexes)
        RefreshSpatialIndex()
    End Sub

    Public Sub DeletePoints(start As Integer, count As Integer) Implements IEditableFeature.DeletePoints
        DeletePoints_InternalMutable(start, count)
        RefreshSpatialIndex()
    End Sub

    Public Function Point(index As Integer) As PointM Implements IEditableFeature.Point
        Return Me._pointM(index)
    End Function
    Public Function GetPoints(ByVal indices() As Integer) As PointM() Implements IEditableFeature.GetPoints
        ' One entry per requested index, in the same order; duplicates repeat, and an empty list
        ' gives an empty array.
        Dim ptm(indices.Count - 1) As PointM
        For iii = 0 To indices.Count - 1
            ptm(iii) = Me._pointM(indices(iii))
        Next
        Return ptm
    End Function


#End Region

End Class
