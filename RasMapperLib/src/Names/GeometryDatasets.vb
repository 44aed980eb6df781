' Builds constant dataset path strings under one geometry root, e.g. "Geometry/Cross
' Sections/Polyline Info".
Namespace Names
Public Class GeometryDatasets
  Const BASE As String = "Geometry/"

  Public Class CrossSections
    Public Const BASE As String = GeometryDatasets.BASE & "Cross Sections/"
    Public Const PolylineInfo As String = CrossSections.BASE & "Polyline Info"
    Public Const PolylinePoints As String = CrossSections.BASE & "Polyline Points"
  End Class

End Class
End Namespace
