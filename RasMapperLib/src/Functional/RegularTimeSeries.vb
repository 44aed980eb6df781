' A time series of samples spaced one fixed timestep apart from a start date, so dates are
' computed rather than stored. Sample i is at StartTime plus i timesteps, and EndTime and Duration
' reach one timestep past the last sample. Sample interpolates linearly between neighbouring
' samples. SaveInternal and TryLoad write and read the start date, the timestep in seconds and the
' values under one group, which TimeSeries.LoadAll matches by sH5TypeName.
Imports H5Assist

Namespace Functional

  Public Class RegularTimeSeries
    Inherits DiscreteTimeSeries

    Public Const sH5TypeName As String = "Regular Time Series"
    Public Const sH5StartDateTime As String = "Start Date"
    ''' <summary>
    ''' Attribute name for the timestep, stored as a Double number of seconds.
    ''' </summary>
    Public Const sH5DTSeconds As String = "Timestep (seconds)"

    Private _timeStep As TimeSpan
    Private _startTime As Date
    Private _data As List(Of Double)

    Public Overrides ReadOnly Property Count As Integer
      Get
        Return _data.Count
      End Get
    End Property

    Default Public Overrides Property Value(idx As Integer) As Double
      Get
        Return _data(idx)
      End Get
      Set(value As Double)
        _data(idx) = value
      End Set
    End Property

    Public Overrides ReadOnly Property DateTime(idx As Integer) As Date
      Get
        ' Sample idx sits idx timesteps after the start; with a 10 s step, index 2 is start + 20
        ' s.
        Return _startTime + TimeSpan.FromSeconds(Timestep.TotalSeconds * idx)
      End Get
    End Property

    Public Overrides ReadOnly Property StartTime As Date
      Get
        Return _startTime
      End Get
    End Property

    Public Overrides ReadOnly Property EndTime As Date
      Get
        ' One step past the last sample: 3 samples at a 10 s step give start + 30 s, while the
        ' last sample is at start + 20 s.
        Return _startTime.AddSeconds(Timestep.TotalSeconds * _data.Count)
      End Get
    End Property

    Public ReadOnly Property Timestep As TimeSpan
      Get
        Return _timeStep
      End Get
    End Property

    Public Overrides ReadOnly Property Duration As TimeSpan
      Get
        Return TimeSpan.FromSeconds(Timestep.TotalSeconds * _data.Count)
      End Get
    End Property

    Sub New(start As Date, data As IList(Of Double), timestep As TimeSpan)
      Me.New(start, data, timestep, "", "")
    End Sub

    Sub New(start As Date, data As IList(Of Double), timestep As TimeSpan, variableName As String, units As String)
      MyBase.New(variableName, units)
      _startTime = start
      _data = data.ToList
      _timeStep = timestep
    End Sub

    Sub New(start As Date, data As IList(Of Double), timestepSeconds As Double)
      Me.New(start, data, TimeSpan.FromSeconds(timestepSeconds), "", "")
    End Sub

    Protected Overrides Sub SaveInternal(h5w As H5Writer, groupName As String)
      h5w.WriteAttribute(Of String)(groupName, TimeSeries.sH5TypeAttribute, sH5TypeName)

      ' The start date is written as text by ToString and read back by Date.TryParse in TryLoad.
      h5w.WriteAttribute(Of String)(groupName, sH5StartDateTime, Me.StartTime.ToString)

      h5w.WriteAttribute(Of Double)(groupName, sH5DTSeconds, Me.Timestep.TotalSeconds)
      h5w.WriteArray(Of Double)(groupName & "/Data", _data.ToArray)
    End Sub

    ''' <summary>
    ''' Returns Nothing if the group, the start date, the timestep or the Data dataset is missing,
    ''' if the date text does not parse, or if any call throws. Variable and units start as empty
    ''' strings and are filled by LoadVariableUnits.
    ''' </summary>
    Public Shared Function TryLoad(hr As H5Reader, groupName As String) As RegularTimeSeries
      Try
        If Not (hr.ExistsAsGroup(groupName)) Then Return Nothing

        Dim startStr As String = ""
        If Not (hr.TryReadAttributeScalar(groupName, sH5StartDateTime, startStr)) Then Return Nothing

        Dim startDT As Date
        If Not Date.TryParse(startStr, startDT) Then Return Nothing

        Dim dtSecs As Double = 0.0
        If Not hr.TryReadAttributeScalar(groupName, sH5DTSeconds, dtSecs) Then Return Nothing

        Dim dt As TimeSpan = TimeSpan.FromSeconds(dtSecs)

        If Not hr.ExistsAsDataset(groupName & "/Data") Then Return Nothing

        Dim data As Double() = Nothing
        hr.ReadDataset(groupName & "/Data", data)

        Dim varName As String = "", units As String = ""
        TimeSeries.LoadVariableUnits(hr, groupName, varName, units)

        Return New RegularTimeSeries(startDT, data, dt, varName, units)

      Catch ex As Exception
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Appends one sample and moves EndTime and Duration out by one timestep.
    ''' </summary>
    Public Sub Add(v As Double)
      _data.Add(v)
    End Sub

    Public Overrides Function CopyData() As List(Of Double)
      Return _data.ToList
    End Function

    Public Overrides Function CopyDates() As List(Of Date)
      Dim dts As New List(Of Date)
      Dim dt As Date = StartTime
      For i As Integer = 0 To Count - 1
        dts.Add(dt.AddSeconds(Timestep.TotalSeconds * i))
      Next
      Return dts
    End Function

    Public Overrides Function Sample(dt As Date, Optional canExtrapolate As Boolean = False) As Double
      If Count = 0 Then Return Double.NaN
      If (dt = StartTime) Then Return _data.First
      If (dt = EndTime) Then Return _data.Last
      If (dt < StartTime) Then Return If(canExtrapolate, _data.First, Double.NaN)
      If (dt > EndTime) Then Return If(canExtrapolate, _data.Last, Double.NaN)

      Dim offset As TimeSpan = (dt - StartTime)
      ' Duration is Count times the timestep, so this reduces to the offset in timesteps. With a
      ' 10 s step and values 2, 4, 8, a dt of start + 15 s gives 1.5, which blends 4 and 8 equally
      ' into 6.
      Dim dblIndex As Double = (offset.TotalSeconds / Duration.TotalSeconds) * (CDbl(_data.Count))

      Dim idx0 As Integer = CInt(Math.Truncate(dblIndex))
      ' In the last step, between the final sample and EndTime, idx1 is clamped to idx0, so start
      ' + 25 s returns 8 unchanged.
      Dim idx1 As Integer = Math.Min(idx0 + 1, _data.Count - 1)

      Dim w2 As Double = dblIndex - idx0
      Dim w1 As Double = 1.0# - w2

      Dim v0 As Double = _data(idx0)
      Dim v1 As Double = _data(idx1)

      Return w2 * v1 + w1 * v0
    End Function

    Public Function ToIrregularTimeSeries() As IrregularTimeSeries
      ' Dates come from CopyDates, so the new series ends at the last sample date, one step
      ' earlier than this EndTime. The two-argument constructor leaves its variable and units
      ' empty.
      Return New IrregularTimeSeries(Me.CopyData, Me.CopyDates)
    End Function

  End Class

End Namespace
