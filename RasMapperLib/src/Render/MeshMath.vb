' The constructor hands this object to the mesh's LoadTo; the Set methods replace the stored
' cells, faces and face points with the given collections.
Imports RasMapperLib.Mesh

Namespace Render
Public Class MeshMath

    Private _mesh As MeshFV2D

    Private _facePoints As New List(Of FacePoint)
    Private _faces As New List(Of Face)
    Private _cells As Cell()

    Public Sub New(ByVal mesh As MeshFV2D)
        mesh.LoadTo(Me)
    End Sub

    Public Sub SetCells(c As Cell())
        _cells = c
    End Sub
    Public Sub SetFacepoints(fp As List(Of FacePoint))
        _facePoints = fp
    End Sub
    Public Sub SetFaces(f As List(Of Face))
        _faces = f
    End Sub

End Class

End Namespace
