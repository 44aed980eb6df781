' Turns a point sequence into stations, the running sum of DistanceTo between consecutive points,
' and uses them to build a profile or a list of stations, or uses the points directly to build an
' extent.
Option Strict On
Option Explicit On

Module IPointsExtensions

  <Runtime.CompilerServices.Extension()>
  Public Function ToProfile(ipts As IPoints, values() As Single) As Profile
    ' If the number of values differs from the number of points, the result is Nothing rather than
    ' an exception.
    If ipts.PointMCount <> values.Length Then Return Nothing

    Dim prof As New Profile("", "")
    Dim lastStation As Single = 0
    Dim lastV, v As PointM
    For i = 0 To ipts.PointMCount - 1
      v = ipts.PointM(i)
      If i <> 0 Then
        ' For example, points 3 and then 4 apart give stations 0, 3 and 7; the first point always
        ' sits at station 0.
        lastStation += CSng(lastV.DistanceTo(v))
      End If
      prof.Add(lastStation, values(i))
      lastV = v
    Next
    Return prof
  End Function

  <Runtime.CompilerServices.Extension()>
  Public Function ToStations(ipts As IPoints) As Single()
    If ipts Is Nothing Then Return Nothing
    If ipts.PointMCount = 0 Then Return {}

    Dim ar(ipts.PointMCount - 1) As Single

    Dim lastStation As Single = 0
    Dim lastV, v As PointM
    For i = 0 To ipts.PointMCount - 1
      v = ipts.PointM(i)
      If i <> 0 Then
        lastStation += CSng(lastV.DistanceTo(v))
      End If
      ar(i) = lastStation
      lastV = v
    Next
    Return ar
  End Function

  ''' <summary>The X-Y extent of the points.</summary>
  <Runtime.CompilerServices.Extension()>
  Public Function ComputeExtent(ipts As IPoints) As Extent
    Return New Extent(Enumerable.Range(0, ipts.PointMCount).Select(Function(i) ipts.PointM(i)))
  End Function

End Module
