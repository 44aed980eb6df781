''' <summary>
''' A shape type holds a name, an ID and its own new list of allowed chart numbers, copied in
''' argument order from the ParamArray. CulvertShapeTypes exposes nine shared instances with IDs 1
''' to 9. Each instance lists the CulvertChartNumbers shared objects themselves, so those objects
''' can be compared by reference. Some shapes share charts: Arch and Semi-Circle both allow charts
''' 41, 42 and 43, and Low Arch and High Arch both allow chart 52. The shared fields and lists are
''' public and writable, so any change to them is seen by every caller.
''' </summary>
Public Class CulvertShapeType
    Public Name As String
    Public ID As Integer
    Public AllowedChartNumbers As List(Of CulvertChartNumber)
    Public Sub New(name As String, id As Integer, ParamArray chartNums As CulvertChartNumber())
        Me.Name = name
        Me.ID = id
        AllowedChartNumbers = New List(Of CulvertChartNumber)
        For Each chart In chartNums
            AllowedChartNumbers.Add(chart)
        Next
    End Sub
End Class

Public Class CulvertShapeTypes

    Public Shared Circle As New CulvertShapeType("Circular", 1, CulvertChartNumbers.ConcretePipeCulvert, CulvertChartNumbers.CorrMetalPipeCulvert, CulvertChartNumbers.ConcPipeBevRingEntrance, CulvertChartNumbers.CircularCulvert, CulvertChartNumbers.EllipticalInletFace)
    Public Shared Box As New CulvertShapeType("Box", 2, CulvertChartNumbers.FlaredWingwalls, CulvertChartNumbers.FlaredWingwallsAndITEB, CulvertChartNumbers.NinetyDegreeHeadwall, CulvertChartNumbers.SkewedHeadWall, CulvertChartNumbers.NonOffsetFlaredWingwalls, CulvertChartNumbers.OffsetFlaredWingwalls, CulvertChartNumbers.CorrugatedMetalBoxCulvert16, CulvertChartNumbers.CorrugatedMetalBoxCulvert17, CulvertChartNumbers.CorrugatedMetalBoxCulvert18, CulvertChartNumbers.CorrugatedMetalBoxCulvert19, CulvertChartNumbers.Rectangular, CulvertChartNumbers.RectangularConcrete58, CulvertChartNumbers.RectangularConcrete59)
    Public Shared PipeArch As New CulvertShapeType("Pipe Arch", 3, CulvertChartNumbers.EighteenInchCornerRadius34, CulvertChartNumbers.EighteenInchCornerRadius35, CulvertChartNumbers.ThirtyoneInchCornerRadius)
    Public Shared Ellipse As New CulvertShapeType("Ellipse", 4, CulvertChartNumbers.HorizontalEllipseConcrete, CulvertChartNumbers.VerticalEllipseConcrete)
    Public Shared Arch As New CulvertShapeType("Arch", 5, CulvertChartNumbers.ArchCorrugatedMetal41, CulvertChartNumbers.ArchCorrugatedMetal42, CulvertChartNumbers.ArchCorrugatedMetal43)
    Public Shared SemiCircle As New CulvertShapeType("Semi-Circle", 6, CulvertChartNumbers.ArchCorrugatedMetal41, CulvertChartNumbers.ArchCorrugatedMetal42, CulvertChartNumbers.ArchCorrugatedMetal43)
    Public Shared LowArch As New CulvertShapeType("Low Arch", 7, CulvertChartNumbers.LowAndHighCorrugatedMetalArch)
    Public Shared HighArch As New CulvertShapeType("High Arch", 8, CulvertChartNumbers.LowAndHighCorrugatedMetalArch)
    Public Shared ConspanArch As New CulvertShapeType("Conspan Arch", 9, CulvertChartNumbers.SpanRiseRatioApproximate21, CulvertChartNumbers.SpanRiseRatioApproximate41)

End Class
