''' <summary>
''' Converts between ESRI binary float grids (.flt with its .hdr) and .tms grids (layout in GridReader).
''' </summary>
Public NotInheritable Class GridWriter

    ''' <summary>
    ''' The constructor is private, so no instance can be made and the class only holds the shared
    ''' converters.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes the .tms grid as a .flt and its .hdr, in the header layout that SourceGrid reads.
    ''' </summary>
    Public Shared Sub ConvertTMStoflt(ByVal reader As GridReader, ByVal fltFilename As String)
        ' The header is written beside fltFilename by swapping its extension, so "dem.flt" gets
        ' "dem.hdr".
        Using sw As New IO.StreamWriter(IO.Path.ChangeExtension(fltFilename, "hdr"))
            sw.WriteLine("ncols         " & reader.Cols.ToString(Globalization.CultureInfo.InvariantCulture))
            sw.WriteLine("nrows         " & reader.Rows.ToString(Globalization.CultureInfo.InvariantCulture))
            ' The "R" format with the invariant culture writes each Double so that it parses back
            ' to the same value, with a period as the decimal separator in any locale.
            sw.WriteLine("xllcorner     " & reader.XllCorner.ToString("R", Globalization.CultureInfo.InvariantCulture))
            sw.WriteLine("yllcorner     " & reader.YllCorner.ToString("R", Globalization.CultureInfo.InvariantCulture))
            sw.WriteLine("cellsize      " & reader.CellSize.ToString("R", Globalization.CultureInfo.InvariantCulture))
            sw.WriteLine("NODATA_value  " & reader.NoDataValue.ToString("R", Globalization.CultureInfo.InvariantCulture))
            ' BinaryWriter writes Singles little-endian, so the header declares LSBFIRST to match
            ' the data written below.
            sw.WriteLine("byteorder     LSBFIRST")
        End Using
        Using bw As New IO.BinaryWriter(IO.File.Create(fltFilename))
            For r As Int32 = 0 To reader.Rows - 1
                For c As Int32 = 0 To reader.Cols - 1
                    ' Values go out top row first, each row left to right, which is the row order
                    ' that ConvertfltToTMS reads back.
                    bw.Write(reader.Values(r, c))
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes the .flt grid as the .tms that the parameters name, with their value name, units and tolerance.
    ''' </summary>
    Public Shared Sub ConvertfltToTMS(ByVal fltFilename As String, ByVal parameters As GridWriterParameters)
        Dim cols, rows As Int32
        Dim xll, yll, cellSize As Double
        ' These defaults stand when the header leaves a key out: no-data -9999, little-endian,
        ' corner-registered, and zero columns and rows.
        Dim noData As Single = -9999
        Dim msbFirst As Boolean = False
        Dim centered As Boolean = False
        For Each line As String In IO.File.ReadAllLines(IO.Path.ChangeExtension(fltFilename, "hdr"))
            ' Keys are matched without regard to case, and lines with fewer than two fields are
            ' skipped. A repeated key keeps its last value.
            Dim parts As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length < 2 Then Continue For
            Dim value As String = parts(1)
            Select Case parts(0).ToLowerInvariant()
                Case "ncols" : cols = Int32.Parse(value, Globalization.CultureInfo.InvariantCulture)
                Case "nrows" : rows = Int32.Parse(value, Globalization.CultureInfo.InvariantCulture)
                Case "xllcorner" : xll = Double.Parse(value, Globalization.CultureInfo.InvariantCulture)
                Case "yllcorner" : yll = Double.Parse(value, Globalization.CultureInfo.InvariantCulture)
                Case "xllcenter" : xll = Double.Parse(value, Globalization.CultureInfo.InvariantCulture) : centered = True
                Case "yllcenter" : yll = Double.Parse(value, Globalization.CultureInfo.InvariantCulture) : centered = True
                Case "cellsize" : cellSize = Double.Parse(value, Globalization.CultureInfo.InvariantCulture)
                Case "nodata_value" : noData = Single.Parse(value, Globalization.CultureInfo.InvariantCulture)
                Case "byteorder" : msbFirst = value.ToUpperInvariant().StartsWith("MSB")
            End Select
        Next
        ' A center-registered origin lies half a cell inside the corner. With a cell size of 10
        ' and xllcenter 105, xll becomes 100.
        If centered Then
            xll -= cellSize / 2
            yll -= cellSize / 2
        End If

        Dim bytes As Byte() = IO.File.ReadAllBytes(fltFilename)
        ' CLng keeps cols * rows * 4 from overflowing Int32. A short file is rejected, and any
        ' extra bytes are ignored.
        If bytes.Length < CLng(cols) * rows * 4 Then Throw New IO.InvalidDataException(fltFilename & " holds fewer than " & cols & " x " & rows & " values.")
        Dim tol As Single = parameters.Tolerance
        Using bw As New IO.BinaryWriter(IO.File.Create(parameters.Filename))
            ' A Nothing name or unit is written as an empty string. BinaryWriter length-prefixes
            ' strings, which is the form GridReader's ReadString expects.
            bw.Write(If(parameters.ValueName, ""))
            bw.Write(If(parameters.ValueUnits, ""))
            bw.Write(tol)
            bw.Write(cols)
            bw.Write(rows)
            bw.Write(xll)
            bw.Write(yll)
            bw.Write(cellSize)
            bw.Write(noData)
            Dim row(cols - 1) As Single
            For r As Int32 = 0 To rows - 1
                ' Reversing a big-endian row in place puts each value's bytes in little-endian
                ' order but leaves the values in reverse column order.
                If msbFirst Then Array.Reverse(bytes, r * cols * 4, cols * 4)
                Buffer.BlockCopy(bytes, r * cols * 4, row, 0, cols * 4)
                If msbFirst Then
                    ' Each value's bytes were reversed with the row, so the order of the values is reversed too.
                    Array.Reverse(row)
                End If
                ' Only no-data cells at the two ends are trimmed. With 5 columns and [nd, 3, nd,
                ' 4, nd], startCol is 1, endCol is 3 and the count is 3, and the inner nd is kept.
                ' An all-no-data row gets a count of 0.
                Dim startCol As Int32 = 0
                Dim endCol As Int32 = cols - 1
                While startCol <= endCol AndAlso row(startCol) = noData
                    startCol += 1
                End While
                While endCol >= startCol AndAlso row(endCol) = noData
                    endCol -= 1
                End While
                bw.Write(startCol)
                bw.Write(endCol - startCol + 1)
                For c As Int32 = startCol To endCol
                    Dim v As Single = row(c)
                    ' Values are rounded to the nearest multiple of tol. With tol 0.01, 12.3456
                    ' becomes 12.35; Math.Round sends exact halves to even. A tol of zero or less
                    ' leaves values unchanged.
                    If v <> noData AndAlso tol > 0 Then v = CSng(System.Math.Round(v / tol) * tol)
                    bw.Write(v)
                Next
            Next
        End Using
    End Sub
End Class
