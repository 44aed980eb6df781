Option Strict On
Imports System.Runtime.InteropServices

Namespace Mesh

    ''' <summary>
    ''' Represents details of a 2D area cell
    ''' </summary>
    ''' <remarks></remarks>
    <ComVisible(False)> _
    <DebuggerDisplay("({Point.X}, {Point.Y})")> _
    Public Structure Cell

        ''' <summary>
        ''' Represents the central / input point that the 2D area cell was built around
        ''' </summary>
        Public Point As Point2Double

        ''' <summary>
        ''' Represents the terrain elevation associated with this cell
        ''' </summary>
        Public MinimumElevation As Single

        ''' <summary>
        ''' Represents the indices of the FacePoints that form the closed polygon of this 2D area cell
        ''' </summary>
        ''' <remarks></remarks>
        Public Faces As IList(Of Integer)

        ''' <summary>
        ''' Faces is left as Nothing here, so IsInitialized is False and the face lookups throw
        ''' until Faces is assigned.
        ''' </summary>
        Public Sub New(ByVal center As Point2Double)
            Point = center
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Point = New Point2Double(x, y)
        End Sub

        Public Function IsInitialized() As Boolean
            Return Faces IsNot Nothing
        End Function


        ''' <summary>
        ''' IndexOf finds the first occurrence of face. The step after the last entry wraps to the
        ''' first; with 4 entries, position 3 gives Faces(0).
        ''' </summary>
        Public Function NextCCWFaceByGlobalIndex(ByVal face As Integer) As Integer
            Dim faceIndexLoc As Integer = Faces.IndexOf(face)

            If faceIndexLoc = -1 Then
                Throw New ArgumentException("This face does not belong to this cell.")
            End If

            Dim tempIdx As Integer = faceIndexLoc + 1
            If tempIdx = Faces.Count Then tempIdx = 0
            Return Faces(tempIdx)
        End Function

        ''' <summary>
        ''' face is a position in Faces, not a face id, and must be in 0..Count-1. The result is the
        ''' id held at the next position.
        ''' </summary>
        Public Function NextCCWFaceByLocalIndex(ByVal face As Integer) As Integer
            If face >= Faces.Count OrElse face < 0 Then
                Throw New ArgumentException("Face is OOB")
            End If

            Dim fi As Integer = face + 1
            If fi = Faces.Count Then fi = 0
            Return Faces(fi)
        End Function

        Public Function NextCWFaceByGlobalIndex(ByVal face As Integer) As Integer

            Dim faceIndexLoc As Integer = Faces.IndexOf(face)

            If faceIndexLoc = -1 Then
                Throw New ArgumentException("This face does not belong to this cell.")
            End If

            ' The step before position 0 wraps to the last entry, Faces(Count - 1).
            Dim tempIdx As Integer = faceIndexLoc - 1
            If tempIdx = -1 Then tempIdx = Faces.Count - 1
            Return Faces(tempIdx)
        End Function

        Public Function NextCWFaceByLocalIndex(ByVal face As Integer) As Integer
            If face >= Faces.Count OrElse face < 0 Then
                Throw New ArgumentException("Face is OOB")
            End If

            Dim fi As Integer = face - 1
            If fi = -1 Then fi = Faces.Count - 1
            Return Faces(fi)
        End Function

    End Structure

End Namespace
