Imports System.Runtime.InteropServices

Namespace ArrivalTime
''' <summary>
''' Attaches the series value found at an extremum. ToWindowSeries compares the Values of
''' neighbouring entries to choose each window's slope and bounds.
''' </summary>
<DebuggerDisplay("Extrema: {LocalExtrema}, value={Value}")>
<StructLayout(LayoutKind.Sequential)>
Public Structure LocalExtremaValue
    Public LocalExtrema As LocalExtrema
    Public Value As Single

    Public Sub New(ByVal localExtrema As LocalExtrema, ByVal value As Single)
        Me.LocalExtrema = localExtrema
        Me.Value = value
    End Sub
End Structure
End Namespace
