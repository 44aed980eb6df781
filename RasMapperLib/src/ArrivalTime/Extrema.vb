Namespace ArrivalTime
''' <summary>
''' Direction of change between neighbouring values. Indeterminate is the third option for when
''' neither rising nor falling applies.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Enum Slope
    Increasing
    Decreasing
    Indeterminate
End Enum

''' <summary>
''' Minima are valleys, maxima are peaks
''' </summary>
''' <remarks></remarks>
Public Enum ExtremaType
    ''' <summary>
    ''' Minima is fixed at 0, which makes Maxima 1.
    ''' </summary>
    Minima = 0
    Maxima
End Enum
End Namespace
