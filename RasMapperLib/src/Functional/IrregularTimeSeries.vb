' A time series of samples at arbitrary dates, kept as two parallel lists where index i of each
' belongs to the same sample. Sample interpolates linearly between the two stored dates around the
' requested one and expects the dates in ascending order. SaveInternal writes the values plus
' round-trip date strings under the group that TimeSeries.Save has already created.
Imports H5Assist

Namespace Functional
  Partial Public Class IrregularTimeSeries
    Inherits DiscreteTimeSeries


    Public Const sH5TypeName As String = "Irregular Time Series"

    ''' <summary>
    ''' Kept the same length as _data: the constructor copies both inputs and Add appends to both.
    ''' Neither checks that the lengths match.
    ''' </summary>
    Private _dateTimes As List(Of Date)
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
        Return _dateTimes(idx)
      End Get
    End Property

#Region "Discrete Interface"
    Public Overrides ReadOnly Property StartTime As Date
      Get
        ' On an empty series this and EndTime return the default Date, so Duration is zero.
        Return _dateTimes.FirstOrDefault
      End Get
    End Property
    Public Overrides ReadOnly Property EndTime As Date
      Get
        Return _dateTimes.LastOrDefault
      End Get
    End Property

    Public Overrides ReadOnly Property Duration As TimeSpan
      Get
        Return EndTime - StartTime
      End Get
    End Property
#End Region

    Sub New(data As IList(Of Double), dateTimes As IList(Of Date))
      Me.New(data, dateTimes, "", "")
    End Sub

    Sub New(data As IList(Of Double), dateTimes As IList(Of Date), variable As String, units As String)
      MyBase.New(variable, units)

      ' ToList copies the inputs, so later changes to the caller's lists do not affect this
      ' series.
      _data = data.ToList
      _dateTimes = dateTimes.ToList
    End Sub

    Public Sub Add(v As Double, dt As Date)
      _data.Add(v)
      _dateTimes.Add(dt)
    End Sub

    ''' <summary>
    ''' Writes the type attribute, the values as Data and the dates as round-trip text in Dates.
    ''' </summary>
    Protected Overrides Sub SaveInternal(h5w As H5Writer, groupName As String)
      h5w.WriteAttribute(Of String)(groupName, TimeSeries.sH5TypeAttribute, sH5TypeName)
      h5w.WriteArray(Of Double)(groupName & "/Data", _data.ToArray)
      ' The "o" format keeps the full date, time and kind, so each string parses back to the same
      ' Date.
      h5w.WriteArray(Of String)(groupName & "/Dates", _dateTimes.Select(Function(d) d.ToString("o")).ToArray)
    End Sub

    Public Overrides Function CopyData() As List(Of Double)
      Return _data.ToList()
    End Function

    Public Overrides Function CopyDates() As List(Of Date)
      Return _dateTimes.ToList()
    End Function

    Public Overrides Function Sample(dt As Date, Optional canExtrapolate As Boolean = False) As Double
      If (Me.Count = 0) Then Return Double.NaN
      If (dt = Me.StartTime) Then Return _data.First()
      If (dt = Me.EndTime) Then Return _data.Last()
      If (dt < Me.StartTime) Then Return If(canExtrapolate, _data.First(), Double.NaN)
      If (dt > Me.EndTime) Then Return If(canExtrapolate, _data.Last, Double.NaN)

      ' The range checks above mean dt lies strictly between the first and last dates. The loop
      ' therefore stops at the first later date, at i of 1 or more, so i - 1 is valid. With dates
      ' 0 h, 1 h and 3 h, values 10, 20 and 40, and dt of 2 h: i is 2, w2 is 0.5 and the result is
      ' 30. A dt equal to an interior date gives w2 of 0 at the next index and returns that date's
      ' value.
      For i As Integer = 0 To Me.Count - 1
        Dim next_dt As Date = _dateTimes(i)
        If (dt < next_dt) Then
          Dim prev_dt As Date = _dateTimes(i - 1)
          Dim w2 As Double = ((dt - prev_dt).TotalSeconds / (next_dt - prev_dt).TotalSeconds)
          Dim w1 As Double = 1.0 - w2
          Return (w2 * _data(i)) + (w1 * _data(i - 1))
        End If
      Next

      Return Double.NaN
    End Function

  End Class
End Namespace
