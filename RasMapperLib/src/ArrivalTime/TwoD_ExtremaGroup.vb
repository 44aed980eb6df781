' Describes a run of consecutive cells in one 2D area, together with per-cell info rows, extrema
' and water-surface arrays. It answers whether a given area and cell index fall inside that run.
Namespace ArrivalTime
Public Class TwoD_ExtremaGroup
    Public TwoD_Area As Integer
    Public StartCell As Integer
    Public NumCells As Integer
    Public EndCell As Integer
    Public Info As Integer(,)
    Public Extrema As Integer()
    Public WSValues As Single(,)

    Public Sub New(ByVal info As Integer(,), ByVal extrema As Integer(), ByVal wsValues As Single(,), ByVal twoD_area As Integer, ByVal startCell As Integer)
        Me.Info = info
        Me.Extrema = extrema
        Me.WSValues = wsValues
        Me.TwoD_Area = twoD_area
        Me.StartCell = startCell
        ' The run length is the number of info rows, and EndCell is inclusive: startCell 10 with 5
        ' info rows gives cells 10 through 14.
        NumCells = info.GetLength(0)
        EndCell = startCell + NumCells - 1
    End Sub

    Public Function Contains(ByVal twoD_area As Integer, ByVal cellIndex As Integer) As Boolean
        If twoD_area <> Me.TwoD_Area Then
            Return False
        End If

        ' A cell matches only when its area matches and it lies within StartCell..EndCell, both
        ' ends included.
        If cellIndex < StartCell OrElse cellIndex > EndCell Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The third column of Info holds the starting extremum type as an integer. cellIndex is used
    ''' directly as the Info row.
    ''' </summary>
    Public Function ExtremaStartType(ByVal cellIndex As Integer) As ExtremaType
        Return CType(Info(cellIndex, 2), ExtremaType)
    End Function
End Class
End Namespace
