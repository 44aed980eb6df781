''' <summary>Inputs and look-ups of the main window tests only.</summary>
Public Module MainWindowHelpers

    Public Function LayerNames(group As TreeNode) As String()
        Return group.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    ''' <summary>A 10 x 10 GeoTIFF of cells of 1 with its top-left corner at (0, 10), value = row + column.</summary>
    Public Function WriteTiff(dir As String, name As String) As String
        Dim tif As String = Path.Combine(dir, name & ".tif")
        Dim data(9, 9) As Single
        For r = 0 To 9
            For c = 0 To 9
                data(r, c) = r + c
            Next
        Next
        TiffAssist.FloatTiffWriter.Write(tif, data, New TiffAssist.TiffMetadata(Of Single)(-9999))
        Geospatial.GDALAssist.Metadata.SetLocationInfo(tif, 0, 10, 1)
        Return tif
    End Function

    ''' <summary>A project file as the program writes it on Windows, with the rasters as map layers.</summary>
    Public Function WriteRasmap(dir As String, name As String, ParamArray layers As String()) As String
        Dim rasmap As String = Path.Combine(dir, name & ".rasmap")
        Dim xml As String = "<RASMapper><Version>2.0.0</Version><MapLayers Checked=""True"" Expanded=""True"">" &
            String.Concat(layers.Select(Function(l) "<Layer Name=""" & l & """ Type=""InterpolatedLayer"" Checked=""True"" Filename="".\" & l & ".tif"" />")) &
            "</MapLayers></RASMapper>"
        File.WriteAllText(rasmap, xml)
        Return rasmap
    End Function
End Module
