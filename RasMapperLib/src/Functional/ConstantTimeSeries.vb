' A time series that returns one fixed value at every date, through a lambda that ignores its date
' argument.
Namespace Functional
  Partial Public Class ConstantTimeSeries
    Inherits FunctionalTimeSeries

    Sub New(constVal As Double)
      Me.New(constVal, "", "")
    End Sub

    Sub New(constVal As Double, varName As String, units As String)
      MyBase.New(Function(dt As Date) constVal, varName, units)
    End Sub

  End Class
End Namespace
