' Extension that flips an ExtremaType: Maxima becomes Minima, and every other value, Minima
' included, becomes Maxima.
Namespace ArrivalTime
Friend Module ArrivalTimeExtensions
    <System.Runtime.CompilerServices.Extension>
    Function SwapType(ByVal eType As ExtremaType) As ExtremaType
        If eType = ExtremaType.Maxima Then
            Return ExtremaType.Minima
        End If

        Return ExtremaType.Maxima
    End Function
End Module
End Namespace
