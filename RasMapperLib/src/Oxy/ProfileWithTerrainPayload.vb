Namespace Oxy
    Partial Public Class LinePlotter
        ''' <summary>
        ''' One line of a structure profile plot: how to get the profile for a feature id, and the
        ''' name, colour and width of its series.
        ''' </summary>
        Public Class ProfileWithTerrainPayload
            Public GetProfileFunc As Func(Of Integer, Profile)
            Public SeriesName As String = ""
            Public SeriesColor As OxyPlot.OxyColor = OxyPlot.OxyColors.Black
            Public StrokeThickness As Double = 1.0
        End Class
    End Class
End Namespace
