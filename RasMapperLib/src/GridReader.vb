''' <summary>
''' Reads a .tms grid written by GridWriter.ConvertfltToTMS.
''' </summary>
''' <remarks>
''' Layout (little-endian, strings as BinaryWriter writes them): value name, value units, tolerance
''' (Single), columns and rows (Int32), lower-left X and Y and cell size (Double), the no-data value
''' (Single); then for each row from the top, the first column with data and the count of columns
''' from there to the last column with data (Int32 each), and those values (Single). The no-data
''' cells at both ends of a row are skipped, and the values are rounded to the tolerance.
''' </remarks>
Public Class GridReader
    Public ReadOnly Filename As String
    Public ValueName As String
    Public ValueUnits As String
    Public Tolerance As Single
    Public Cols As Int32
    Public Rows As Int32
    Public XllCorner As Double
    Public YllCorner As Double
    Public CellSize As Double
    Public NoDataValue As Single
    ''' <summary>
    ''' Values by row from the top, then column; cells without data hold NoDataValue.
    ''' </summary>
    Public Values As Single(,)

    Public Sub New(ByVal tmsFilename As String)
        Filename = tmsFilename
        Using br As New IO.BinaryReader(IO.File.OpenRead(tmsFilename))
            ValueName = br.ReadString()
            ValueUnits = br.ReadString()
            Tolerance = br.ReadSingle()
            Cols = br.ReadInt32()
            Rows = br.ReadInt32()
            XllCorner = br.ReadDouble()
            YllCorner = br.ReadDouble()
            CellSize = br.ReadDouble()
            NoDataValue = br.ReadSingle()
            ReDim Values(Rows - 1, Cols - 1)
            For r As Int32 = 0 To Rows - 1
                Dim startCol As Int32 = br.ReadInt32()
                Dim count As Int32 = br.ReadInt32()
                For c As Int32 = 0 To Cols - 1
                    If c >= startCol AndAlso c < startCol + count Then
                        Values(r, c) = br.ReadSingle()
                    Else
                        Values(r, c) = NoDataValue
                    End If
                Next
            Next
        End Using
    End Sub
End Class
