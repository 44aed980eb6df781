' Wraps an array of 2D velocity vectors. Copy builds a new array of equal length, so replacing
' entries in one array leaves the other unchanged.
Option Strict On

Namespace Mesh

    <DebuggerDisplay("Count = {Velocity.Count}, ({Velocity(0).X}, {Velocity(0).Y})")>
    Public Structure FacePointVels

        Public Sub New(vel As Vector2D())
            Velocity = vel
        End Sub

        Public Function Copy() As FacePointVels
            Dim copyPts(Velocity.Count - 1) As Vector2D
            For i As Integer = 0 To copyPts.Count - 1
                copyPts(i) = Velocity(i)
            Next
            Return New FacePointVels(copyPts)
        End Function

        Public Velocity As Vector2D()

    End Structure

End Namespace
