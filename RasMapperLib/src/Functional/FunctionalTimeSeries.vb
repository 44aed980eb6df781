' A time series defined by a function of date instead of stored samples. Sample calls the stored
' lambda directly, so the series covers the whole Date range. Discretize samples the lambda into a
' RegularTimeSeries, which is the form that can be saved.
Namespace Functional
  Partial Public Class FunctionalTimeSeries
    Inherits TimeSeries

    Private _lambda As Func(Of Date, Double)

    ''' <summary>
    ''' Frequency multiplies elapsed seconds, so it acts as radians per second: a frequency of 1
    ''' gives a period of about 6.28 seconds. With no offsetDate, time is measured from
    ''' Date.MinValue.
    ''' </summary>
    Public Shared Function SineWave(Optional amplitude As Double = 1.0, Optional frequency As Double = 1.0, Optional offsetDate As Date? = Nothing) As FunctionalTimeSeries
      Dim offset As Date = Date.MinValue
      If offsetDate.HasValue Then offset = offsetDate.Value
      Return New FunctionalTimeSeries(Function(dt As Date) amplitude * Math.Sin(frequency * (dt - offset).TotalSeconds))
    End Function

    Public Overrides ReadOnly Property StartTime As Date
      Get
        Return Date.MinValue
      End Get
    End Property

    Public Overrides ReadOnly Property EndTime As Date
      Get
        Return Date.MaxValue
      End Get
    End Property

    Sub New(lambda As Func(Of Date, Double))
      Me.New(lambda, "", "")
    End Sub

    Sub New(lambda As Func(Of Date, Double), varName As String, units As String)
      MyBase.New(varName, units)
      _lambda = lambda
    End Sub

    ''' <summary>
    ''' canExtrapolate is ignored because the lambda accepts any date.
    ''' </summary>
    Public Overrides Function Sample(dt As Date, Optional canExtrapolate As Boolean = False) As Double
      Return _lambda.Invoke(dt)
    End Function

    ''' <summary>
    ''' Produces count samples, the first at startDate. A count of 0 gives an empty series.
    ''' </summary>
    ''' <summary>
    ''' A function has no values to store; Discretize it and save the result instead.
    ''' </summary>
    Protected Overrides Sub SaveInternal(hw As H5Assist.H5Writer, groupName As String)
      Throw New NotSupportedException("A functional time series can't be saved; discretize it first.")
    End Sub

    ''' <summary>
    ''' Sample i is taken at startDate plus i times dt, so dt of 60 s and count 3 samples at
    ''' startDate, +60 s and +120 s. A count of zero or less gives an empty series. Variable and
    ''' Units carry over.
    ''' </summary>
    Public Function Discretize(startDate As Date, dt As TimeSpan, count As Integer) As RegularTimeSeries
      Dim values As New List(Of Double)
      For i As Integer = 0 To count - 1
        values.Add(Sample(startDate.AddSeconds(dt.TotalSeconds * i), False))
      Next
      Return New RegularTimeSeries(startDate, values, dt, Variable, Units)
    End Function

  End Class
End Namespace
