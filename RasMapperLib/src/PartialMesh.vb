''' <summary>
''' Pairs a 2D mesh with the extent over which it is valid and a timestamp.
''' </summary>
Public Class PartialMesh

    Public Mesh As MeshFV2D
    Public ValidExtent As Extent
    Public Timestamp As Date

    Public Sub New(mesh As MeshFV2D, ext As Extent, time As Date)

        Me.Mesh = mesh
        Me.ValidExtent = ext
        Me.Timestamp = time

    End Sub


End Class
