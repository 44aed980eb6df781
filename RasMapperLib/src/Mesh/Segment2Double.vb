' MinY and MaxY ignore point order, while DeltaY is signed, B.Y minus A.Y, and so is negative when
' B lies below A.
Option Strict On

Namespace Mesh

    Public Structure Segment2Double
        Public A As Point2Double
        Public B As Point2Double
        Public Function MaxY() As Double
            Return Math.Max(A.Y, B.Y)
        End Function
        Public Function MinY() As Double
            Return Math.Min(A.Y, B.Y)
        End Function
        Public Function DeltaY() As Double
            Return B.Y - A.Y
        End Function
    End Structure

End Namespace
