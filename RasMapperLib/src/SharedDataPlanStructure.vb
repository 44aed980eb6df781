Partial Public Class SharedData
    ''' <summary>
    ''' A plan as the event conditions see it: its file, the extension of its flow file (".u01",
    ''' which links it to an event), its simulation window, and whether it is the project's active
    ''' plan.
    ''' </summary>
    Public Class PlanStructure
        Public PlanFilename As String = ""
        Public FlowExtension As String = ""
        Public StartDate As Date = Date.MinValue
        Public EndDate As Date = Date.MaxValue
        Public IsActivePlan As Boolean
        Public Title As String = ""

        Public Sub New()
        End Sub

        ''' <summary>The plan a result was computed from, read from the result's plan attributes.</summary>
        Public Sub New(results As RASResults)
            Dim pa As PlanAttributes = results.PlanAttributes
            If pa Is Nothing Then Return
            PlanFilename = pa.PlanFilename
            Title = pa.PlanTitle
            FlowExtension = System.IO.Path.GetExtension(pa.FlowFilename)
            StartDate = pa.StartTime
            EndDate = pa.EndTime
        End Sub
    End Class
End Class
