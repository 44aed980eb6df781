' Holds per-cross-section mapping results: each MappedXSIS, identified by its ID, collects
' XSISMapPoint records in the order Add is called. Each record carries an index, Z and M values
' and a stream direction pair.
Namespace Mapping
    <System.Diagnostics.DebuggerDisplay("XSIS {ID}: {MapPoints.Count} points")>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class MappedXSIS
        Public ID As Integer
        ''' <summary>
        ''' Created empty with the object, so Add never meets Nothing; points with the same index
        ''' are not merged.
        ''' </summary>
        Public MapPoints As New List(Of XSISMapPoint)
        Public Sub New(ID As Integer)
            Me.ID = ID
        End Sub
        Public Sub Add(index As Integer, z As Single, m As Single, streamNX As Single, streamNY As Single)
            MapPoints.Add(New XSISMapPoint(index, z, m, streamNX, streamNY))
        End Sub
        ''' <summary>
        ''' Overload for callers without a stream direction; StreamNX and StreamNY are stored as 0.
        ''' </summary>
        Public Sub Add(index As Integer, z As Single, m As Single)
            MapPoints.Add(New XSISMapPoint(index, z, m, 0.0F, 0.0F))
        End Sub
    End Class

    <System.Diagnostics.DebuggerDisplay("Map Point {Index}: Z={Z}, M={M}")>
    Public Class XSISMapPoint
        Public Index As Integer
        Public Z As Single
        Public M As Single
        Public StreamNX As Single
        Public StreamNY As Single
        Public Sub New(index As Integer, z As Single, m As Single, streamNX As Single, streamNY As Single)
            Me.Index = index
            Me.Z = z
            Me.M = m
            Me.StreamNX = streamNX
            Me.StreamNY = streamNY
        End Sub
    End Class
End Namespace
