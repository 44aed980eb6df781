' Wraps a polygon's point list so that edit tools can move, insert and delete vertices while
' keeping the ring closed, with the last point always mirroring the first. Edits that touch index
' 0 or the closing index are rerouted so both ends change together. Insert edits also shift the
' stored part start indices. Each edit ends with PointDataChanged so the derived polygon data is
' rebuilt from the edited list.
Imports System.Drawing
Imports RasMapperLib.EditLayers

Public Class PolygonEditable
    Inherits Polygon
    Implements IEditableFeature

    Public Sub New(polygon As Polygon)
        MyBase.New()

        ' Takes its own copy of the source points and part starts, so edits here do not go through
        ' the source polygon's point list.
        Me._pointM = polygon.CopyPointList()
        Me._partStartIndex = polygon.PartStartArrayToList

    End Sub

    Public Sub New(pms As PointMs)
        MyBase.New()

        Me._pointM = New PointMs
        pms.CopyTo(Me._pointM)

        ' Closes the ring: a lone point is repeated, and an open chain gets its first point
        ' appended, so A,B,C becomes A,B,C,A.
        If Me.Count = 1 Then
            Me._pointM.Add(Me._pointM(0))
        ElseIf Not Me._pointM.First.Equal(Me._pointM.Last) Then
            Me._pointM.Add(Me._pointM.First)
        End If

        Me.PointDataChanged()

    End Sub

    Private _editCount As Integer = 0
    ReadOnly Property EditCount As Integer
        Get
            Return _editCount
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "PolygonEditable" & Me.PointLabel(HasZ, HasM)
    End Function

    Private Function IEditableFeature_Save() As Feature Implements EditLayers.IEditableFeature.Save
        Return Save()
    End Function

    Function Save() As Polygon
        Return New Polygon(Me.CopyPoints(), Me._partStartIndex)
    End Function

#Region "Drawing"
    ''' <summary>
    ''' With fewer than three points there is no area to draw, so two points are drawn as a single
    ''' segment.
    ''' </summary>
    Public Overrides Function PlotGraphic(raster As RasterM, g As Graphics, symbology As Symbology) As Boolean
        If Me.Count <= 1 Then
            Return False
        ElseIf Me.Count = 2 Then
            Dim seg As New SegmentM(Me.FirstPointM, Me.LastPointM)
            Return seg.PlotGraphic(raster, g, symbology)
        Else
            ' After the base polygon draws, the first-to-last segment is drawn on top, and only if
            ' the base call reported success.
            Dim seg As New SegmentM(Me.FirstPointM, Me.LastPointM)
            Dim plotted As Boolean = MyBase.PlotGraphic(raster, g, symbology)
            If plotted Then
                seg.PlotGraphic(raster, g, symbology)
            End If
            Return plotted
        End If
    End Function
#End Region
#Region "Editing"
    Public Function Point(index As Integer) As PointM Implements IEditableFeature.Point
        Return Me._pointM(index)
    End Function

    ''' <summary>
    ''' Results follow the order of indices, and a repeated index returns the same point more than
    ''' once.
    ''' </summary>
    Public Function GetPoints(indices As Integer()) As PointM() Implements IEditableFeature.GetPoints
        Dim out_pts(indices.Count - 1) As PointM
        For i As Integer = 0 To indices.Count - 1
            out_pts(i) = Me._pointM(indices(i))
        Next
        Return out_pts
    End Function

    Public Sub TransformFeature(transformer As Transform) Implements IEditableFeature.TransformFeature
        For i As Integer = 0 To _pointM.Count - 1
            transformer.TransformPointM(_pointM(i))
        Next
        Me.PointDataChanged()
    End Sub
    Public Sub TransformPoint(transformer As Transform, index As Integer) Implements IEditableFeature.TransformPoint
        ' The closing point is an alias of point 0, so either index moves both ends of the ring.
        If index = _pointM.Count - 1 Then
            index = 0
        End If
        transformer.TransformPointM(Me._pointM(index))
        If index = 0 Then
            transformer.TransformPointM(Me._pointM(_pointM.Count - 1))
        End If
        Me.PointDataChanged()
    End Sub
    ''' <summary>
    ''' As TransformPoint for each index, with the closing point taken as the first so no point
    ''' moves twice.
    ''' </summary>
    Public Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer)) Implements IEditableFeature.TransFormPoints
        For Each index As Integer In indexes.Select(Function(i) If(i = _pointM.Count - 1, 0, i)).Distinct()
            TransformPoint(transformer, index)
        Next
    End Sub
    Public Sub InsertPoint(point As PointM, index As Integer) Implements IEditableFeature.InsertPoint
        ' An index one past the closing point wraps to the front; for A,B,C,A with P at 4 the list
        ' becomes P,A,B,C,A, and then the closing point is replaced, giving P,A,B,C,P.
        If index = _pointM.Count Then
            index = 0
        End If
        Me._pointM.Insert(index, point)
        If index = 0 Then
            _pointM(_pointM.Count - 1) = _pointM(0)
        End If

        If Me._partStartIndex IsNot Nothing Then
            For i As Integer = 0 To _partStartIndex.Count - 1
                ' Only parts that start strictly after the insert position move back by one.
                If _partStartIndex(i) > index Then
                    _partStartIndex(i) += 1
                End If
            Next
        End If

        Me.PointDataChanged()
    End Sub

    Public Sub InsertPoints(startIdx As Integer, points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        Me.InsertPoints_InternalMutable(startIdx, points)

        If Me._partStartIndex IsNot Nothing Then
            For i As Integer = 0 To _partStartIndex.Count - 1
                ' Part starts after startIdx shift by the whole batch size.
                If _partStartIndex(i) > startIdx Then
                    _partStartIndex(i) += points.Count
                End If
            Next
        End If

        Me.PointDataChanged()
    End Sub

    Public Sub InsertPoints(sortedIndexes As IList(Of Integer), points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        InsertPoints_InternalMutable(sortedIndexes, points)
        If Me._partStartIndex IsNot Nothing Then
            For i As Integer = 0 To _partStartIndex.Count - 1
            Next
        End If
    End Sub

    Public Sub DeletePoints(indexes As IList(Of Integer)) Implements IEditableFeature.DeletePoints
        ' Marks the indices to delete in a bit array, so a duplicate index deletes only once.
        Dim bba As New ByteBitArray(Me.Count)
        For Each idx As Integer In indexes
            bba(idx) = True
        Next

        Dim firstPointDeleted As Boolean = False

        ' Deleting either end deletes both; for A,B,C,D,A with index 0 marked, indices 0 and 4 go.
        If bba(0) OrElse bba(Me._pointM.Count - 1) Then
            bba(0) = True
            bba(Me._pointM.Count - 1) = True
            firstPointDeleted = True
        End If

        ' Removing from the end backwards keeps the lower marked indices valid.
        For i As Integer = Me._pointM.Count - 1 To 0 Step -1
            If bba(i) Then
                Me._pointM.RemoveAt(i)
            End If
        Next

        ' Re-closes the ring on the new first point, so B,C,D becomes B,C,D,B; with one point or
        ' none left, no closing point is added.
        If firstPointDeleted AndAlso Me._pointM.Count > 1 Then
            Dim pt0 As PointM = Me._pointM(0)
            Me._pointM.Add(pt0)
        End If

        Me.PointDataChanged()
    End Sub
    Public Sub DeletePoints(start As Integer, count As Integer) Implements IEditableFeature.DeletePoints
        Me.DeletePoints(Enumerable.Range(start, count).ToArray)
    End Sub
#End Region
End Class
