Option Strict On
Imports System.Runtime.InteropServices
Imports System.Drawing

Namespace Mesh

    ''' <summary>
    ''' Faces is a shared reference, so copies of this structure share and modify the same list.
    ''' </summary>
    <DebuggerDisplay("({Point.X}, {Point.Y})")>
    <ComVisible(False)>
    Public Structure FacePoint
        ' A mesh-point can be used in multiple faces
        ' A facepoint has one location
        'Each facepoint is surrounded by one or more faces.

        ''' <summary>
        ''' Represents the horizontal location of the facepoint
        ''' </summary>
        ''' <remarks></remarks>
        Public Point As Point2Double

        ''' <summary>
        ''' Represents the mesh faces that this facepoint is associated with.
        ''' </summary>
        ''' <remarks></remarks>
        Public Faces As IList(Of Integer)

        ''' <summary>
        ''' Faces stays Nothing, so the face lookups throw until it is assigned.
        ''' </summary>
        Public Sub New(ByVal pt As Point2Double)
            Point = pt
        End Sub

        Public Sub New(pt As PointM)
            Point = New Point2Double(pt)
        End Sub

        Public Function PointM() As PointM
            Dim Pt As New PointM
            Pt.Assign(Point.X, Point.Y)
            Return Pt
        End Function

        ''' <summary>
        ''' Returns the next position, not a face id, unlike the Cell methods, and does no range
        ''' check. With 3 faces: 2 gives 0 and 0 gives 1.
        ''' </summary>
        Public Function CCWFaceByLocalIndex(ByVal fi As Integer) As Integer
            Return If(fi = Faces.Count - 1, 0, fi + 1)
        End Function

        ''' <summary>
        ''' Position 0, and any negative value, gives Count - 1. With 3 faces, 0 gives 2.
        ''' </summary>
        Public Function CWFaceByLocalIndex(ByVal fi As Integer) As Integer
            Return If(fi > 0, fi - 1, Faces.Count - 1)
        End Function

        Public Function CCWFaceByGlobalIndex(face As Integer) As Integer

            ' IndexOf finds the first occurrence, so a repeated face id always resolves to its
            ' first position.
            Dim faceIndex = Faces.IndexOf(face)

            If faceIndex = -1 Then
                Throw New ArgumentException("This face does not belong to this Face-point.")
            End If

            Dim tempFaceIndex = faceIndex + 1
            If tempFaceIndex = Faces.Count Then
                tempFaceIndex = 0
            End If

            Return Faces(tempFaceIndex)
        End Function

        Public Function CWFaceByGlobalIndex(face As Integer) As Integer

            Dim faceIndex = Faces.IndexOf(face)

            If faceIndex = -1 Then
                Throw New ArgumentException("This face does not belong to this Face-point.")
            End If

            Dim tempFaceIndex = faceIndex - 1
            If tempFaceIndex = -1 Then
                tempFaceIndex = Faces.Count - 1
            End If

            Return Faces(tempFaceIndex)
        End Function

        ''' <summary>
        ''' The null marker compares only the location, and its Faces is Nothing.
        ''' </summary>
        Private Shared NullPoint As Point2Double = New Point2Double(Double.MinValue, Double.MinValue)
        Public Shared NullFacePoint As New FacePoint(NullPoint)
        Public Function IsNull() As Boolean
            If Point.X = NullPoint.X AndAlso Point.Y = NullPoint.Y Then
                Return True
            End If
            Return False
        End Function


    End Structure

    ''' <summary>
    ''' Represents details of the face-around-facepoint, using simple data components. To be used in contexts such as preprocessing before becoming one or more 'Face' or 'FacePoint' objects.
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure FaceAroundFacePoint

        ''' <summary>
        ''' Represents the index of the face
        ''' </summary>
        ''' <remarks></remarks>
        Public faceIndex As Integer

        ''' <summary>
        ''' Represents the orientation 
        ''' </summary>
        ''' <remarks></remarks>
        Public faceOrientation As Integer

        ''' <summary>
        ''' Represents the bearing of the face away from the facepoint.
        ''' </summary>
        ''' <remarks></remarks>
        Public bearing As Double

        ''' <summary>
        ''' Represents if the face is a perimeter face or an internal face.
        ''' </summary>
        ''' <remarks></remarks>
        Public isPerimeter As Boolean

        Public Sub New(faceIndex As Integer, faceOrientation As Integer, bearing As Double, isPerimeter As Boolean)
            Me.faceIndex = faceIndex
            Me.faceOrientation = faceOrientation
            Me.bearing = bearing
            Me.isPerimeter = isPerimeter
        End Sub

        ''' <summary>
        ''' Orders by ascending bearing; it can be passed as a Comparison to List.Sort.
        ''' </summary>
        Public Shared Function CompareBearings(ByVal a As FaceAroundFacePoint, ByVal b As FaceAroundFacePoint) As Integer
            If a.bearing < b.bearing Then Return -1
            If a.bearing = b.bearing Then Return 0
            Return 1
        End Function

    End Structure

End Namespace
