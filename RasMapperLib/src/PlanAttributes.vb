' Holds one plan's descriptive metadata and moves it to and from a binary stream. The metadata
' covers file names, titles, a short ID, the run's start and end times, and the computation and
' output intervals. StreamOut and StreamIn are the only behaviour, and they use the same fixed
' field sequence, so a record written by one is read back by the other. Each string field starts
' as an empty string rather than Nothing.
Imports Utility.Extensions

Public Class PlanAttributes
    Implements Global.Utility.Systems.IStreamableObject

    Public PlanFilename As String = ""
    Public PlanTitle As String = ""
    Public PlanShortID As String = ""
    Public GeometryFilename As String = ""
    Public GeometryTitle As String = ""
    Public FlowFilename As String = ""
    Public FlowTitle As String = ""
    Public StartTimeString As String = ""
    Public EndTimeString As String = ""
    ''' <summary>
    ''' StartTime and EndTime are separate from StartTimeString and EndTimeString. Nothing in this
    ''' class derives one from the other, so whoever fills the object must keep them consistent.
    ''' </summary>
    Public StartTime As Date
    Public EndTime As Date
    Public ComputeTimestepBaseString As String = ""
    Public ComputeTimestepBaseSeconds As Single
    Public OutputTimestepBaseString As String = ""
    Public OutputTimestepBaseSeconds As Single

    ''' <summary>
    ''' Fields are written in a fixed sequence. Strings go through WriteStringA, dates through the
    ''' Date Write overload, and the two interval values as 4-byte Singles.
    ''' </summary>
    Public Sub StreamOut(bw As System.IO.BinaryWriter) Implements Global.Utility.Systems.IStreamableObject.StreamOut
        bw.WriteStringA(PlanFilename)
        bw.WriteStringA(PlanTitle)
        bw.WriteStringA(PlanShortID)
        bw.WriteStringA(GeometryFilename)
        bw.WriteStringA(GeometryTitle)
        bw.WriteStringA(FlowFilename)
        bw.WriteStringA(FlowTitle)
        bw.WriteStringA(StartTimeString)
        bw.WriteStringA(EndTimeString)
        bw.Write(StartTime)
        bw.Write(EndTime)
        bw.WriteStringA(ComputeTimestepBaseString)
        bw.Write(ComputeTimestepBaseSeconds)
        bw.WriteStringA(OutputTimestepBaseString)
        bw.Write(OutputTimestepBaseSeconds)
    End Sub

    ''' <summary>
    ''' Reading is purely positional, so this sequence must match StreamOut exactly. Adding,
    ''' removing or reordering a field in only one of the two methods shifts every later read onto
    ''' the wrong bytes.
    ''' </summary>
    Public Sub StreamIn(br As System.IO.BinaryReader) Implements Global.Utility.Systems.IStreamableObject.StreamIn
        PlanFilename = br.ReadStringA()
        PlanTitle = br.ReadStringA()
        PlanShortID = br.ReadStringA()
        GeometryFilename = br.ReadStringA()
        GeometryTitle = br.ReadStringA()
        FlowFilename = br.ReadStringA()
        FlowTitle = br.ReadStringA()
        StartTimeString = br.ReadStringA()
        EndTimeString = br.ReadStringA()
        StartTime = br.ReadDate()
        EndTime = br.ReadDate()
        ComputeTimestepBaseString = br.ReadStringA()
        ComputeTimestepBaseSeconds = br.ReadSingle()
        OutputTimestepBaseString = br.ReadStringA()
        OutputTimestepBaseSeconds = br.ReadSingle()
    End Sub
End Class
