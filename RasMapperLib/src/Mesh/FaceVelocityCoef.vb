' Sums outer products of face normals into a symmetric 2x2 matrix. Complete then divides by its
' determinant, so Compute returns the inverse matrix times (B1, B2). Call Complete only once,
' after every normal has been added, or the matrix is rescaled again.
Option Strict On
Imports System.Runtime.InteropServices

Namespace Mesh

    <ComVisible(False)> _
    <DebuggerDisplay("({A11}, {A12}, {A22})")> _
    Public Structure FaceVelocityCoef

        Public A11, A22, A12 As Single

        Private _ct As Integer

        Public Sub AddFaceNormal(ByVal norm As Vector2D)
            A11 += norm.X * norm.X
            A22 += norm.Y * norm.Y
            A12 += norm.X * norm.Y
            _ct += 1
        End Sub

        Public Sub AddWeightedFaceNormal(ByVal norm As Vector2D, ByVal wK As Single)
            A11 += norm.X * norm.X * wK
            A22 += norm.Y * norm.Y * wK
            A12 += norm.X * norm.Y * wK
            _ct += 1
        End Sub

        Public Sub Complete()
            Dim DetInv As Single = (A11 * A22 - A12 * A12)
            If DetInv = 0F Then
                ' The A values will be zero in the degenerate case that we only have a two-neighbor face
                If _ct = 0 Then
                    Throw New Exception("No inputs for the coefficient matrix")
                End If
                ' Example: normals (1,0) and (-1,0) give det 0 and _ct=2, so Compute returns
                ' (B1/2, B2/2).
                A11 = 1.0! / _ct
                A12 = 0.0!
                A22 = 1.0! / _ct
            Else
                DetInv = 1.0! / DetInv
                A11 *= DetInv
                A22 *= DetInv
                A12 *= DetInv
            End If
        End Sub

        ''' <summary>
        ''' Swapping A11 with A22 and negating A12 turns the scaled matrix into the inverse. With
        ''' normals (1,0) and (0,1), det is 1, so the result is (B1, B2).
        ''' </summary>
        Public Function Compute(ByVal B1 As Single, ByVal B2 As Single) As Vector2D
            Dim au As Single = A22 * B1 - A12 * B2
            Dim av As Single = -A12 * B1 + A11 * B2
            Return New Vector2D(au, av)
        End Function

    End Structure

End Namespace
