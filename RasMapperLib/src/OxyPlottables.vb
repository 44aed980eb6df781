' Bundles OxyPlot series and annotations into two public lists so they can be handed to a plot
' together; the constructors copy the given sequences into new lists with ToList, and any
' collection not supplied starts empty.
Imports OxyPlot.Axes
Imports OxyPlot.Series

Public Class OxyPlottables
    Public Series As List(Of Series)
    Public Annotations As List(Of OxyPlot.Annotations.Annotation)

    Sub New()
        Series = New List(Of Series)
        Annotations = New List(Of OxyPlot.Annotations.Annotation)
    End Sub
    Sub New(series As IEnumerable(Of Series))
        Me.Series = series.ToList
        Annotations = New List(Of OxyPlot.Annotations.Annotation)
    End Sub

    Sub New(series As IEnumerable(Of Series), annos As IEnumerable(Of OxyPlot.Annotations.Annotation))
        Me.Series = series.ToList
        Me.Annotations = annos.ToList()
    End Sub
End Class
