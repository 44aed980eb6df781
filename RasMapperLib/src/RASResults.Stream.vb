Partial Public Class RASResults
    Implements Global.Utility.Systems.IStreamableObject

    Private _eventConditions As RASEventConditions

    ''' <summary>
    ''' The event conditions (meteorology, observed data) stored in this plan's file, read on first
    ''' use.
    ''' </summary>
    Public ReadOnly Property EventConditions As RASEventConditions
        Get
            If _eventConditions Is Nothing Then _eventConditions = New RASEventConditions(Me)
            Return _eventConditions
        End Get
    End Property

#Region "Streamable"
    ''' <summary>
    ''' Sends what LoadFileStructure reads (run type, unit system, output time profiles, grain
    ''' classes) with the file name and its last write time, then the geometry. A result streamed in
    ''' therefore reads the file again only once it has changed.
    ''' </summary>
    Public Sub StreamOut(bw As IO.BinaryWriter) Implements Global.Utility.Systems.IStreamableObject.StreamOut
        Global.Utility.Systems.Pipe.WriteString(bw, If(SourceFilename, ""))
        Global.Utility.Systems.Pipe.WriteString(bw, If(Name, ""))
        bw.Write(_structureTime.ToBinary())
        bw.Write(_steadyHydraulics)
        bw.Write(_quasiUnsteadyHydraulics)
        bw.Write(_unsteadyHydraulics)
        bw.Write(_unsteadySediment)
        bw.Write(_uncertaintyAnalysis)
        Global.Utility.Systems.Pipe.WriteString(bw, UnitsSystemLabel)
        For Each tp In {_timeProfiles, _dssHydrographTimes, _dssProfileTimes, _sedimentProfiles, _sedimentXSProfiles}
            bw.Write(tp IsNot Nothing)
            If tp IsNot Nothing Then
                Global.Utility.Systems.Pipe.WriteStringArray(bw, NoNothings(tp.ProfileNames))
                Global.Utility.Systems.Pipe.WriteArray(bw, tp.SimulationTimes)
                Global.Utility.Systems.Pipe.WriteArray(bw, tp.ProfileDates)
            End If
        Next
        Global.Utility.Systems.Pipe.WriteStringArray(bw, NoNothings(_sedimentGrainClasses))
        bw.Write(Geometry IsNot Nothing)
        If Geometry IsNot Nothing Then Geometry.StreamOut(bw)
        bw.Flush()
    End Sub

    ''' <summary>
    ''' Reads the fields in StreamOut's order into this (empty) result.
    ''' </summary>
    Public Sub StreamIn(br As IO.BinaryReader) Implements Global.Utility.Systems.IStreamableObject.StreamIn
        SourceFilename = Global.Utility.Systems.Pipe.ReadString(br)
        SetDisplayName(Global.Utility.Systems.Pipe.ReadString(br))
        _structureTime = Date.FromBinary(br.ReadInt64())
        _steadyHydraulics = br.ReadBoolean()
        _quasiUnsteadyHydraulics = br.ReadBoolean()
        _unsteadyHydraulics = br.ReadBoolean()
        _unsteadySediment = br.ReadBoolean()
        _uncertaintyAnalysis = br.ReadBoolean()
        _UnitsSystemLabel = Global.Utility.Systems.Pipe.ReadString(br)
        _SIUnits = (_UnitsSystemLabel = "SI" OrElse _UnitsSystemLabel = "SI Units")
        Dim profiles(4) As TimeProfile
        For i = 0 To profiles.Length - 1
            If br.ReadBoolean() Then
                profiles(i) = New TimeProfile With {
                    .ProfileNames = Global.Utility.Systems.Pipe.ReadStringArray(br),
                    .SimulationTimes = Global.Utility.Systems.Pipe.ReadArray(Of Double)(br),
                    .ProfileDates = Global.Utility.Systems.Pipe.ReadArray(Of Double)(br)}
            End If
        Next
        _timeProfiles = profiles(0)
        _dssHydrographTimes = profiles(1)
        _dssProfileTimes = profiles(2)
        _sedimentProfiles = profiles(3)
        _sedimentXSProfiles = profiles(4)
        _sedimentGrainClasses = Global.Utility.Systems.Pipe.ReadStringArray(br)
        If br.ReadBoolean() Then
            Geometry = New RASGeometry()
            Geometry.StreamIn(br, Me)
        End If
    End Sub
    ''' <summary>
    ''' Missing names (a grain class list read as one empty slot) are sent as "".
    ''' </summary>
    Private Shared Function NoNothings(names As String()) As String()
        If names Is Nothing Then Return New String() {}
        Return names.Select(Function(n) If(n, "")).ToArray()
    End Function
#End Region

End Class
