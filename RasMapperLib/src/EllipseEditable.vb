' Makes an ellipse editable as a feature. One constructor rebuilds an existing Ellipse from its
' values and the other builds a full circle. Edits then act on the inherited geometry: a move
' transforms only the center, a handle drag picks rotation or scaling, and Save turns the current
' state into a plain Ellipse.
Imports RasMapperLib.EditLayers

Public Class EllipseEditable
    Inherits Ellipse
    Implements IEditableFeature

    Public Sub New(ellips As Ellipse)
        MyBase.New(ellips.Center, ellips.RadiusX, ellips.RadiusY, ellips.AngleRotation, ellips.Section)
    End Sub

    ''' <summary>
    ''' Creates a circle at Center with radius
    ''' </summary>
    Public Sub New(c As PointM, rad As Double)
        MyBase.New(c, rad, EllipseSection.All)
    End Sub

    Public Sub TransformFeature(transformer As Transform) Implements IEditableFeature.TransformFeature
        ' Only the center passes through the transformer, and radii, rotation and section are
        ' handed back unchanged, so a move shifts the shape without resizing it. Initialize writes
        ' the moved center back into the base.
        Dim c As PointM = Center
        transformer.TransformPointM(c)
        MyBase.Initialize(c, RadiusX, RadiusY, AngleRotation, Section)
    End Sub

    Public Sub TransformPoint(transformer As Transform, index As Integer) Implements IEditableFeature.TransformPoint
        Throw New NotImplementedException()
    End Sub

    Public Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer)) _
            Implements IEditableFeature.TransFormPoints
        ' Only the first index is read, and it names a bounding-box handle rather than a vertex,
        ' so an empty list fails here. The Rotation handle rotates the shape, and any other handle
        ' scales it.
        Dim boxIdx As ModificationBoundingBoxIndices = CType(indexes(0), ModificationBoundingBoxIndices)
        If boxIdx = ModificationBoundingBoxIndices.Rotation Then
            MyBase.RotateFeature(transformer)
        Else
            MyBase.ScaleFeature(transformer, boxIdx)
        End If
    End Sub


    Public Sub DeletePoints(indexes As IList(Of Integer)) Implements IEditableFeature.DeletePoints
        Throw New NotImplementedException()
    End Sub

    Public Sub DeletePoints(start As Integer, count As Integer) Implements IEditableFeature.DeletePoints
        Throw New NotImplementedException()
    End Sub

    Public Sub InsertPoint(point As PointM, index As Integer) Implements IEditableFeature.InsertPoint
        Throw New NotImplementedException()
    End Sub

    Public Sub InsertPoints(startIdx As Integer, points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        Throw New NotImplementedException()
    End Sub

    Public Sub InsertPoints(sortedIndexes As IList(Of Integer), points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        Throw New NotImplementedException()
    End Sub

    Public Function Point(index As Integer) As PointM Implements IEditableFeature.Point
        Throw New NotImplementedException()
    End Function
    Public Function GetPoints(indices As Integer()) As PointM() Implements IEditableFeature.GetPoints
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Returns a new Ellipse rather than this editable object, built from the current values.
    ''' </summary>
    Public Function Save() As Feature Implements IEditableFeature.Save
        ' The saved shape keeps the Section this object holds.
        Return New Ellipse(Center, RadiusX, RadiusY, AngleRotation, Section)
    End Function


End Class
