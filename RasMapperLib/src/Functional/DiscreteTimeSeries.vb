' Abstract base for time series backed by stored samples, where subclasses supply the sample
' count, indexed values and dates, the covered duration, and list copies of the values and dates.
Imports H5Assist

Namespace Functional
  Public MustInherit Class DiscreteTimeSeries
    Inherits TimeSeries

    Public MustOverride ReadOnly Property Count As Integer
    Default Public MustOverride Property Value(idx As Integer) As Double
    Public MustOverride ReadOnly Property DateTime(idx As Integer) As Date
    Public MustOverride ReadOnly Property Duration As TimeSpan


    Public Sub New()
    End Sub

    Public Sub New(variable As String, units As String)
      MyBase.New(variable, units)
    End Sub

    Public MustOverride Function CopyData() As List(Of Double)
    Public MustOverride Function CopyDates() As List(Of Date)
  End Class
End Namespace
