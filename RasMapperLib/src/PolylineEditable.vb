' A polyline whose point list can be changed in place: points can be transformed, inserted or
' deleted, and Save turns the edited shape back into a plain Polyline. The mutators shown here
' change the inherited point list and part start indices directly, then call PointDataChanged.
' Length is summed from the segments on each read.
Imports RasMapperLib.EditLayers

Public Class PolylineEditable
  Inherits Polyline
  Implements IEditableFeature

  Private _editCount As Integer = 0
  Public ReadOnly Property EditCount As Integer
    Get
      Return _editCount
    End Get
  End Property

  Public Sub New(polyline As Polyline)
    _pointM = polyline.CopyPointList
    _partStartIndex = polyline.PartStartArrayToList
    PointDataChanged()
  End Sub
  Public Sub New()
    MyClass.New(New PointMs())
  End Sub

  Public Sub New(pms As PointMs)
    ' Copies pms into a new buffer, so later edits leave the caller's list unchanged.
    _pointM = New PointMs
    pms.CopyTo(_pointM)
    PointDataChanged()
  End Sub

  ''' <summary>
  ''' Adopts pms without copying, so edits also change the caller's list; the Boolean only tells
  ''' this overload apart from the copying one.
  ''' </summary>
  Private Sub New(pms As PointMs, yesIWantToUseThisBufferPlaceholderArgument As Boolean)
    _pointM = pms
    PointDataChanged()
  End Sub
  Public Shared Function CreateFromBuffer(pms As PointMs) As PolylineEditable
    Return New PolylineEditable(pms, True)
  End Function

  Public Overrides Function ToString() As String
    Return "PolylineEditable" + PointLabel(HasZ, HasM)
  End Function

  Private Function IEditableFeature_Save() As Feature Implements IEditableFeature.Save
    Return Save()
  End Function

  Public Function Save() As Polyline
    ' Builds a new Polyline from copied points and the current part start indices.
    Return New Polyline(CopyPoints, _partStartIndex)
  End Function

  Public Function Point(index As Integer) As PointM Implements IEditableFeature.Point
    Return _pointM(index)
  End Function

  Public Function GetPoints(indices As Integer()) As PointM() Implements IEditableFeature.GetPoints
    Dim pts(indices.Count - 1) As PointM
    For i = 0 To indices.Count - 1
      pts(i) = _pointM(indices(i))
    Next
    Return pts
  End Function

  Public Sub TransformFeature(transformer As Transform) Implements IEditableFeature.TransformFeature
    For i = 0 To _pointM.Count - 1
      transformer.TransformPointM(_pointM(i))
    Next
    PointDataChanged()
  End Sub

  Public Sub TransformPoint(transformer As Transform, index As Integer) Implements IEditableFeature.TransformPoint
    transformer.TransformPointM(_pointM(index))
    PointDataChanged()
  End Sub

  Public Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer)) Implements IEditableFeature.TransFormPoints
    ' Distinct makes a repeated index get transformed only once.
    For Each index As Integer In indexes.Distinct()
      transformer.TransformPointM(_pointM(index))
    Next
    PointDataChanged()
  End Sub

  Public Sub AddPoint(point As PointM)
    ' Appending at Count puts the point at the end of the last part.
    InsertPoint(point, Count)
  End Sub
  Public Sub InsertPoint(point As PointM, index As Integer) Implements IEditableFeature.InsertPoint
    _pointM.Insert(index, point)

    ' Only part starts after index shift by one, so with starts {0,3}, inserting at 2 gives {0,4},
    ' while inserting at 3 keeps {0,3} and the new point begins the second part.
    If _partStartIndex IsNot Nothing Then
      For i = 0 To _partStartIndex.Count - 1
        If _partStartIndex(i) > index Then
          _partStartIndex(i) += 1
        End If
      Next
    End If
    PointDataChanged()
  End Sub

  Public Shadows Sub ResetLength()
    MyBase.ResetLength()
  End Sub
  Public Overrides ReadOnly Property Length As Double
    Get
      Dim totalLength As Double = 0
      ' Summed from the segments on every read.
      For i = 0 To SegmentCount() - 1
        totalLength += Segment(i).Length
      Next
      Return totalLength
    End Get
  End Property

  Public Sub DeletePoints(indexes As System.Collections.Generic.IList(Of Integer)) Implements IEditableFeature.DeletePoints
    DeletePoints_InternalMutable(indexes)
  End Sub
  Public Sub DeletePoints(start As Integer, count As Integer) Implements IEditableFeature.DeletePoints
    DeletePoints_InternalMutable(start, count)
  End Sub

  Public Sub InsertPoints(startIdx As Integer, points As System.Collections.Generic.IList(Of PointM)) Implements IEditableFeature.InsertPoints
    InsertPoints_InternalMutable(startIdx, points)
  End Sub

  Public Sub InsertPoints(sortedIndexes As System.Collections.Generic.IList(Of Integer), points As System.Collections.Generic.IList(Of PointM)) Implements IEditableFeature.InsertPoints
    InsertPoints_InternalMutable(sortedIndexes, points)
  End Sub
End Class
