''' <summary>
''' Groups a culvert's selected shape type, chart number and scale number.
''' </summary>
Public Class CulvertShape
    Public CulvertShapeType As CulvertShapeType
    Public CulvertChartNumber As CulvertChartNumber
    Public CulvertScaleNumber As CulvertScaleNumber

End Class
