' A list of time series whose text form is the comma-joined variable names, passed through
' InParentheses.
Imports System.Runtime.InteropServices
Imports Utility.Extensions

Namespace Functional
  <ComVisible(False)>
  Public Class TimeSeriesCollection
    Inherits List(Of TimeSeries)

    Public Overrides Function ToString() As String
      Return String.Join(",", Me.Select(Function(ts) ts.Variable)).InParentheses
    End Function
  End Class
End Namespace
