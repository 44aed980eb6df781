''' <summary>
''' Bounds in X and Y, with a flag telling whether those bounds are defined.
''' </summary>
Public Interface IExtent
    ReadOnly Property MaxX As Double
    ReadOnly Property MinX As Double

    ReadOnly Property MaxY As Double
    ReadOnly Property MinY As Double

    ReadOnly Property MaxMinXYDefined As Boolean
End Interface
