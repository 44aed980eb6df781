Imports System.Xml

Public MustInherit Class utilLayer
    ''' <summary>
    ''' Construct a collection of Layers from a collection of files
    ''' </summary>
    ''' <param name="layerpath">The ISP of the layer or search path for the files</param>
    ''' <param name="filenames">The list of filenames</param>
    ''' <returns>The list of constructed layers, with sources attached</returns>
    ''' <remarks></remarks>
    Public Shared Function Load_Files(layerpath As String,
                                      filenames As List(Of String)) As List(Of Layer)
        Return Load_Files(layerpath, filenames.ToArray)
    End Function

    ''' <summary>
    ''' Construct a collection of Layers from a collection of files
    ''' </summary>
    ''' <param name="layerpath">The ISP of the layer or search path for the files</param>
    ''' <param name="filenames">The array of filenames</param>
    ''' <returns>The list of constructed layers, with sources attached</returns>
    ''' <remarks></remarks>
    Public Shared Function Load_Files(layerpath As String,
                                      filenames() As String) As List(Of Layer)
        ' Files with other extensions are skipped without error. The order of the returned layers
        ' follows the order of the file names.
        Dim layers As New List(Of Layer)
        Dim grdlayer As Layer = Nothing
        For Each filename As String In filenames
            Dim srcname As String = IO.Path.GetFileNameWithoutExtension(filename)
            Select Case IO.Path.GetExtension(filename).ToLower()
                Case ".shp"
                    ' The layer name is layerpath and the file name joined directly, with no
                    ' separator added, so layerpath must already end with one if one is wanted.
                    Dim slayer As New Layer(layerpath & srcname)
                    slayer.AddSource(New SourceShapefile(filename))
                    layers.Add(slayer)
                Case ".gml"
                    Dim doc As New XmlDocument
                    ' A file that is not well-formed XML throws here, which ends the whole load
                    ' and discards the layers built so far.
                    doc.Load(filename)
                    Dim names As List(Of String) = SourceGML.GetGroupnames(doc)
                    ' Each group in the GML file becomes its own layer, and all of them share the
                    ' one loaded document.
                    For Each name As String In names
                        Dim glayer As New Layer(layerpath & name)
                        glayer.AddSource(New SourceGML(doc, name))
                        layers.Add(glayer)
                    Next
                Case ".gpx"
                    Dim glayer As New Layer(layerpath & srcname)
                    layers.Add(glayer)
                Case ".3dm"
                    Dim mlayer As New Layer(layerpath & srcname)
                    mlayer.AddSource(New Source3dm(filename))
                    layers.Add(mlayer)
                Case ".flt"
                    ' Every .flt file in one call becomes a source of a single layer, named after
                    ' the first grid file met.
                    If grdlayer Is Nothing Then
                        grdlayer = New Layer(layerpath & srcname)
                        layers.Add(grdlayer)
                    End If
                    grdlayer.AddSource(New SourceGrid(filename))
            End Select
        Next
        Return layers
    End Function


    ''' <summary>
    ''' Construct a data source layer from its serialization as XML
    ''' </summary>
    ''' <param name="sourceElement">The XmlElement containing the serialization of the layer</param>
    ''' <returns>The constructed layer</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFromXML(sourceElement As XmlElement) As ISource
        Dim type As String = utilXML.StringAttribute(sourceElement, "Type")
        ' Matching is case-sensitive. An unknown or missing Type returns Nothing, so callers must
        ' check the result.
        Select Case type
            Case "Shapefile"
                Return New SourceShapefile(sourceElement)
            Case "GML"
                Return New SourceGML(sourceElement)
            Case "Grid"
                Return New SourceGrid(sourceElement)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Convert a color to the comma-separate notation used in the serialization for layers
    ''' </summary>
    ''' <param name="color">The color to be converted</param>
    ''' <returns>The comma-separated conversion</returns>
    ''' <remarks></remarks>
    Public Shared Function ColorToCommaSeperated(color As Color) As String
        ' The order is A,R,G,B, matching what ColorFromCommaSeperated reads back. Opaque red gives
        ' "255,255,0,0".
        Return color.A.ToString & "," &
                color.R.ToString & "," &
                color.G.ToString & "," &
                color.B.ToString
    End Function

    ''' <summary>
    ''' Convert a color from the comma-separated notation used in the serialization back to a Color
    ''' </summary>
    ''' <param name="rgba">The comma-separated notation</param>
    ''' <returns>The converted color</returns>
    ''' <remarks></remarks>
    Public Shared Function ColorFromCommaSeperated(rgba As String) As Color
        Dim tokens() As String = rgba.Split(",")
        ' Tokens are converted implicitly to Integer. Fewer than four tokens throws
        ' IndexOutOfRangeException, and values outside 0..255 make FromArgb throw
        ' ArgumentException.
        Return Color.FromArgb(tokens(0), tokens(1), tokens(2), tokens(3))
    End Function

    ''' <summary>
    ''' Return a default color for a layer
    ''' </summary>
    ''' <param name="index">The zero-based index of the layer, or of the source group within the layer</param>
    ''' <returns>The default color for the index</returns>
    ''' <remarks></remarks>
    Public Shared Function ColorDefaultByLayer(index As Integer) As Color
        ' Colors repeat every seven indices, so index 9 gives Red, the same as index 2.
        Select Case index Mod 7
            Case 0 : Return Color.Blue
            Case 1 : Return Color.Green
            Case 2 : Return Color.Red
            Case 3 : Return Color.Orange
            Case 4 : Return Color.LightBlue
            Case 5 : Return Color.Magenta
            Case 6 : Return Color.Gray
            Case Else
        End Select
    End Function
End Class
