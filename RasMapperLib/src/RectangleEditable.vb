' Wraps a RectangleFeature as an IEditableFeature so the edit layer can move, rotate or resize it,
' and Save returns the result as a plain RectangleFeature. All changes go through the inherited
' Initialize, which rebuilds the extent fields and the handle box together.
Imports RasMapperLib.EditLayers

Public Class RectangleEditable
    Inherits RectangleFeature
    Implements IEditableFeature

    ''' <summary>
    ''' Starts from the source rectangle's center, width, height and angle.
    ''' </summary>
    Public Sub New(ByVal rect As RectangleFeature)
        MyBase.New(rect.Center, rect.Width, rect.Height, rect.AngleRotation)
    End Sub

    Public Overloads Sub TransformFeature(ByVal transformer As Transform) Implements IEditableFeature.TransformFeature
        ' Only the center is transformed; width, height and angle are kept, so a whole-feature
        ' transform moves the rectangle without resizing or turning it.
        Dim newCenter As PointM = Center
        transformer.TransformPointM(newCenter)
        Initialize(newCenter, Width, Height, Me.AngleRotation)
    End Sub

    Public Sub TransformPoint(ByVal transformer As Transform, ByVal index As Integer) Implements IEditableFeature.TransformPoint
        Throw New NotImplementedException()
    End Sub

    Public Sub TransFormPoints(ByVal transformer As Transform, ByVal indexes As IList(Of Integer)) Implements IEditableFeature.TransFormPoints
        ' Only the first index is read and names the dragged handle. Rotation goes to
        ' RotateFeature, which needs an Affine transformer, and any other handle goes to
        ' ScaleFeature, which needs a Translate.
        Dim newPointIndex As ModificationBoundingBoxIndices = CType(indexes(0), ModificationBoundingBoxIndices)
        If newPointIndex = ModificationBoundingBoxIndices.Rotation Then
            RotateFeature(transformer)
        Else
            ScaleFeature(transformer, newPointIndex)
        End If
    End Sub

    Public Sub DeletePoints(ByVal indexes As IList(Of Integer)) Implements IEditableFeature.DeletePoints
        Throw New NotImplementedException()
    End Sub

    Public Sub DeletePoints(ByVal start As Integer, ByVal count As Integer) Implements IEditableFeature.DeletePoints
        Throw New NotImplementedException()
    End Sub

    Public Sub InsertPoint(ByVal point As PointM, ByVal index As Integer) Implements IEditableFeature.InsertPoint
        Throw New NotImplementedException()
    End Sub

    Public Sub InsertPoints(ByVal startIdx As Integer, ByVal points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        Throw New NotImplementedException()
    End Sub

    Public Sub InsertPoints(ByVal sortedIndexes As IList(Of Integer), ByVal points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        Throw New NotImplementedException()
    End Sub

    Public Function Point(ByVal index As Integer) As PointM Implements IEditableFeature.Point
        Throw New NotImplementedException()
    End Function

    Public Function GetPoints(ByVal indices() As Integer) As PointM() Implements IEditableFeature.GetPoints
        Throw New NotImplementedException()
    End Function

    Public Function Save() As Feature Implements IEditableFeature.Save
        ' Returns a new plain RectangleFeature holding the edited values.
        Return New RectangleFeature(Center, Width, Height, AngleRotation)
    End Function
End Class
