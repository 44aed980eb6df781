' Wraps an existing Pier so the edit layer can move, rotate or resize it through IEditableFeature,
' and Save turns the edited state back into a plain Pier. A whole-feature transform moves the
' center and transforms editable views of the body and both caps, then reinitializes the pier from
' them. Handle drags read only the first index to choose between rotation and scaling.
Imports RasMapperLib.EditLayers

Public Class PierEditable
    Inherits Pier
    Implements IEditableFeature

    ''' <summary>
    ''' Takes its starting state from the given pier's center, body, top cap, bottom cap and angle.
    ''' </summary>
    Public Sub New(ByVal pier As Pier)
        MyBase.New(pier.Center, pier.Body, pier.TopCap, pier.BottomCap, pier.AngleRotation)
    End Sub

    Public Overloads Sub TransformFeature(ByVal transformer As Transform) Implements IEditableFeature.TransformFeature
        'We need to call pier.initialize so that it can reinitialize the body, topcap, etc.
        Dim newCenter As PointM = Center
        transformer.TransformPointM(newCenter)
        ' Parts that are Nothing stay Nothing and are passed to Initialize that way.
        Dim newBody As RectangleEditable = Nothing
        Dim newtopcap As IEditableFeature = Nothing
        Dim newbottomcap As IEditableFeature = Nothing
        If Body IsNot Nothing Then
            ' RectangleFeature.GetMutableView returns a RectangleEditable, which this cast
            ' expects; a body whose view is another type makes the cast throw.
            newBody = DirectCast(Body.GetMutableView(), RectangleEditable)
            newBody.TransformFeature(transformer)
        End If
        If TopCap IsNot Nothing Then
            newtopcap = TopCap.GetMutableView()
            newtopcap.TransformFeature(transformer)
        End If
        If BottomCap IsNot Nothing Then
            newbottomcap = BottomCap.GetMutableView()
            newbottomcap.TransformFeature(transformer)
        End If
        ' The caps' editable views are cast back to AffineFeature for Initialize, and the angle
        ' passes through unchanged.
        Initialize(newCenter, newBody, DirectCast(newtopcap, AffineFeature), DirectCast(newbottomcap, AffineFeature), AngleRotation)
    End Sub

    Public Sub TransformPoint(ByVal transformer As Transform, ByVal index As Integer) Implements IEditableFeature.TransformPoint
        Throw New NotImplementedException()
    End Sub

    Public Sub TransFormPoints(ByVal transformer As Transform, ByVal indexes As IList(Of Integer)) Implements IEditableFeature.TransFormPoints
        ' Only the first index is read; it names the dragged handle of the modification bounding
        ' box, so an empty list cannot supply it.
        Dim newPointIndex As ModificationBoundingBoxIndices = CType(indexes(0), ModificationBoundingBoxIndices)
        ' The rotation handle goes to RotateFeature and every other handle goes to ScaleFeature,
        ' both inherited from Pier.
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
        ' Returns a plain Pier built from the current center, parts and angle, so callers get a
        ' non-editable feature once editing ends.
        Return New Pier(Center, Body, TopCap, BottomCap, AngleRotation)
    End Function
End Class
