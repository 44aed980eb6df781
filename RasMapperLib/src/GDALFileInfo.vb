''' <summary>
''' Runs the GDAL command-line tools on a file once, at construction, and keeps their text report
''' for lookups. Names ending .shp, .gml or .kml go to ogrinfo with -al -so and are never treated as
''' rasters; anything else goes to gdalinfo. Standard output is split into lines and searched by
''' substring through FindLine. The first band's data type, plus whether a third band exists, sets a
''' private raster category that the Is* queries expose.
''' </summary>
Public Class GDALFileInfo

    Private _filename As String
    Private _lines As String()
    Private _stdOut As String = ""
    Private _stdErr As String = ""
    Private _rasterType As RasterType
    Private _IsValidRaster As Boolean = False

    Public Sub New(filename As String)
        _filename = filename

        Dim extUpr = System.IO.Path.GetExtension(filename).ToLower
        If extUpr = ".shp" OrElse extUpr = ".gml" OrElse extUpr = ".kml" Then
            GDALAssist.Executables.OgrInfo(" -al -so """ & filename & """", _stdOut, _stdErr, Nothing, Nothing, Nothing)
            _IsValidRaster = False
        Else
            GDALAssist.Executables.GdalInfo("""" & filename & """", _stdOut, _stdErr, Nothing, Nothing, Nothing)
            ' A report counts as valid unless standard error mentions "Error" without also
            ' containing "No Errors"; empty error output passes.
            If _stdErr = "" OrElse _stdErr.Contains("No Errors") OrElse Not _stdErr.Contains("Error") Then
                _IsValidRaster = True
            End If
        End If

        ' Only carriage returns split the report, so a line keeps any other line-break characters
        ' the tool wrote; all later lookups use Contains rather than equality, which tolerates
        ' that.
        _lines = _stdOut.Split(vbCr)

        If Not _IsValidRaster Then
            _rasterType = RasterType.None
            Return
        End If

        ' Classification reads only band 1's type: Float32, Int16 or Int32 give Interpolated; Byte
        ' gives Image when a Band 3 line exists and DiscreteByte otherwise; any other type gives
        ' Unknown; and a report with no band line gives None.
        Dim line1 As String = FindLine("Band 1 Block=")
        If line1 = "" Then
            _rasterType = RasterType.None
            Return
        ElseIf line1.Contains("Type=Float32") OrElse line1.Contains("Type=Int16") OrElse line1.Contains("Type=Int32") Then
            _rasterType = RasterType.Interpolated
            Return
        ElseIf line1.Contains("Type=Byte") Then
            If FindLine("Band 3 Block=") = "" Then
                _rasterType = RasterType.DiscreteByte
                Return
            Else
                _rasterType = RasterType.Image
                Return
            End If
        Else
            _rasterType = RasterType.Unknown
        End If

    End Sub

    Public ReadOnly Property IsValidRaster As Boolean
        Get
            Return _IsValidRaster
        End Get
    End Property

    Public Sub ShowInfo()
        ' The report lines are rejoined with carriage returns after a header naming the file, then
        ' shown in a dialog.
        Dim allInfo As String = "File: " & _filename & vbCr & vbCr
        For Each l As String In _lines
            allInfo &= l & vbCr
        Next
        Dim dlg As DisplayTextBlockDialog
        dlg = New DisplayTextBlockDialog(allInfo, "GDAL File Information")
        dlg.Show()
    End Sub

    ''' <summary>
    ''' Returns the index of the first line containing the key anywhere in it, or -1; later matches
    ''' are ignored.
    ''' </summary>
    Public Function FindLineIndex(key As String) As Integer
        'Works for a line in report that has any primary key that is right justified
        'such as Min X or 1.234 Feet
        For i = 0 To _lines.Count - 1
            If _lines(i).Contains(key) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function FindLine(key As String) As String
        'Works for a line in report that has any primary key that is right justified
        'such as Min X or 1.234 Feet
        Dim index As Integer = FindLineIndex(key)
        If index > -1 Then Return _lines(index)
        Return ""
    End Function

    Public Function IsWMSLayer() As Boolean
        ' Only the first report line is checked.
        Return _lines(0).Contains("WMS/OGC Web Map Service")
    End Function

    Public Function IsImage() As Boolean
        Return _rasterType = RasterType.Image
    End Function
    Public Function IsDiscreteByte() As Boolean
        Return _rasterType = RasterType.DiscreteByte
    End Function

    Public Function IsInterpolated() As Boolean
        Return _rasterType = RasterType.Interpolated
    End Function

    Private Enum RasterType
        None
        Interpolated
        DiscreteByte
        Image
        Unknown
    End Enum
End Class
