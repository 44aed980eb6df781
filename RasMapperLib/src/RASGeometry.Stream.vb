Partial Public Class RASGeometry
    Implements Global.Utility.Systems.IStreamableObject

    ''' <summary>
    ''' Sends what ReadParameters reads from the file: the file name, title, unit system and the
    ''' terrain and land cover associations. The feature layers are not sent; they are read from the
    ''' file when asked for.
    ''' </summary>
    Public Sub StreamOut(bw As IO.BinaryWriter) Implements Global.Utility.Systems.IStreamableObject.StreamOut
        Global.Utility.Systems.Pipe.WriteString(bw, If(SourceFilename, ""))
        Global.Utility.Systems.Pipe.WriteString(bw, If(Name, ""))
        bw.Write(_SIUnits)
        bw.Write(_isResult)
        Global.Utility.Systems.Pipe.WriteString(bw, If(_terrainFilename, ""))
        Global.Utility.Systems.Pipe.WriteString(bw, If(_terrainLayername, ""))
        Global.Utility.Systems.Pipe.WriteString(bw, If(_landCoverFilename, ""))
        Global.Utility.Systems.Pipe.WriteString(bw, If(_landCoverLayername, ""))
        bw.Flush()
    End Sub

    ''' <summary>
    ''' Reads the fields in StreamOut's order.
    ''' </summary>
    Public Sub StreamIn(br As IO.BinaryReader) Implements Global.Utility.Systems.IStreamableObject.StreamIn
        SourceFilename = Global.Utility.Systems.Pipe.ReadString(br)
        SetDisplayName(Global.Utility.Systems.Pipe.ReadString(br))
        _SIUnits = br.ReadBoolean()
        _isResult = br.ReadBoolean()
        _terrainFilename = Global.Utility.Systems.Pipe.ReadString(br)
        _terrainLayername = Global.Utility.Systems.Pipe.ReadString(br)
        _landCoverFilename = Global.Utility.Systems.Pipe.ReadString(br)
        _landCoverLayername = Global.Utility.Systems.Pipe.ReadString(br)
        _terrain = Nothing
        _landCover = Nothing
    End Sub

    ''' <summary>
    ''' Reads the geometry of a streamed result.
    ''' </summary>
    Friend Sub StreamIn(br As IO.BinaryReader, res As RASResults)
        _Results = res
        StreamIn(br)
    End Sub

End Class
