''' <summary>
''' The ineffective flow area and blocked obstruction polygon layers of the geometry, and the
''' blocks they put on the cross sections they cross.
''' </summary>
Partial Public Class RASGeometry

    Private _IneffectiveFlowAreas As IneffectiveFlowAreaLayer
    Private _BlockedObstructions As BlockedObstructionLayer

    ''' <summary>
    ''' Made on first use; the polygons load from the geometry file's group.
    ''' </summary>
    Public ReadOnly Property IneffectiveFlowAreas As IneffectiveFlowAreaLayer
        Get
            If _IneffectiveFlowAreas Is Nothing Then _IneffectiveFlowAreas = New IneffectiveFlowAreaLayer(Me)
            Return _IneffectiveFlowAreas
        End Get
    End Property

    Public ReadOnly Property BlockedObstructions As BlockedObstructionLayer
        Get
            If _BlockedObstructions Is Nothing Then _BlockedObstructions = New BlockedObstructionLayer(Me)
            Return _BlockedObstructions
        End Get
    End Property

    ''' <summary>
    ''' Profile stations of the points where a cross section enters and leaves a polygon
    ''' (st1 &lt;= st2). The points lie on the cross section's cutline.
    ''' </summary>
    Public Sub GetStation1AndStation2UsingXS(entryExit As Tuple(Of PointOnPolyline, PointOnPolyline), xsfid As Integer, ByRef st1 As Single, ByRef st2 As Single)
        Dim cutline As Polyline = XS.GetPolyline(xsfid)
        ' Distances along the cutline are shifted by the profile's first station, as for the bank stations.
        Dim first As Single = XS.GetProfileProperties(xsfid).FirstStation
        st1 = first + CSng(cutline.DistanceAlong(entryExit.Item1))
        st2 = first + CSng(cutline.DistanceAlong(entryExit.Item2))
        If st2 < st1 Then
            Dim t As Single = st1
            st1 = st2
            st2 = t
        End If
    End Sub

    ''' <summary>
    ''' Sets the ineffective areas of every cross section from the ineffective flow area polygons.
    ''' </summary>
    ''' <param name="forceElevUpdate">False keeps the elevation (and permanence) of a block already on
    ''' the cross section where a new block overlaps it; True takes the polygons' elevations.</param>
    Public Sub ComputeAllIneffectiveAreasForXSs(forceElevUpdate As Boolean)
        ComputeIneffectiveAreasForXSs(Enumerable.Range(0, XS.FeatureCount), forceElevUpdate)
    End Sub

    ''' <summary>
    ''' Sets the ineffective areas of the cross sections crossed by the given polygons, from all
    ''' polygons that cross them.
    ''' </summary>
    Public Sub ComputeAllIneffectiveAreasIntersectingXS(ifaFids As IEnumerable(Of Integer), forceElevUpdate As Boolean)
        ComputeIneffectiveAreasForXSs(XSsCrossing(IneffectiveFlowAreas, ifaFids), forceElevUpdate)
    End Sub

    Public Sub ComputeAllBlockedObstructionsForXSs(forceElevUpdate As Boolean)
        ComputeBlockedObstructionsForXSs(Enumerable.Range(0, XS.FeatureCount), forceElevUpdate)
    End Sub

    Public Sub ComputeAllBlockedObstructionsIntersectingXS(boFids As IEnumerable(Of Integer), forceElevUpdate As Boolean)
        ComputeBlockedObstructionsForXSs(XSsCrossing(BlockedObstructions, boFids), forceElevUpdate)
    End Sub

    Private Sub ComputeIneffectiveAreasForXSs(xsids As IEnumerable(Of Integer), forceElevUpdate As Boolean)
        For Each xsid In xsids
            Dim old As List(Of RASXS.IneffectiveBlock) = If(XS.GetIneffectives(xsid), New List(Of RASXS.IneffectiveBlock))
            Dim blocks As New List(Of RASXS.IneffectiveBlock)
            For Each b In ObstructionBlocksOnXS(IneffectiveFlowAreas, xsid)
                Dim elev As Single = b.Item3
                Dim perm As Boolean = False
                Dim i As Integer = old.FindIndex(Function(o) o.LeftStation < b.Item2 AndAlso o.RightStation > b.Item1)
                If i >= 0 Then
                    perm = old(i).Permanent
                    If Not forceElevUpdate Then elev = old(i).Elevation
                End If
                blocks.Add(New RASXS.IneffectiveBlock(b.Item1, b.Item2, elev, perm))
            Next
            XS.SetIneffectives(xsid, blocks)
        Next
    End Sub

    Private Sub ComputeBlockedObstructionsForXSs(xsids As IEnumerable(Of Integer), forceElevUpdate As Boolean)
        For Each xsid In xsids
            Dim old As List(Of RASXS.Obstruction) = If(XS.GetObstructions(xsid), New List(Of RASXS.Obstruction))
            Dim blocks As New List(Of RASXS.Obstruction)
            For Each b In ObstructionBlocksOnXS(BlockedObstructions, xsid)
                Dim elev As Single = b.Item3
                Dim i As Integer = old.FindIndex(Function(o) o.LeftStation < b.Item2 AndAlso o.RightStation > b.Item1)
                If i >= 0 AndAlso Not forceElevUpdate Then elev = old(i).Elevation
                blocks.Add(New RASXS.Obstruction(b.Item1, b.Item2, elev))
            Next
            XS.SetObstructions(xsid, blocks)
        Next
    End Sub

    ''' <summary>
    ''' Left station, right station and polygon elevation of each stretch of the cross section
    ''' inside a polygon of the layer, ordered by left station.
    ''' </summary>
    Private Function ObstructionBlocksOnXS(layer As ObstructionAreaLayer, xsid As Integer) As List(Of Tuple(Of Single, Single, Single))
        Dim blocks As New List(Of Tuple(Of Single, Single, Single))
        Dim cutline As Polyline = XS.GetPolyline(xsid)
        If cutline Is Nothing Then Return blocks
        For Each fid In layer.SpatialQueryFIDs(cutline.GetExtent)
            For Each entryExit In layer.Polygon(fid).EntryExitPoints(cutline)
                Dim st1, st2 As Single
                GetStation1AndStation2UsingXS(entryExit, xsid, st1, st2)
                blocks.Add(Tuple.Create(st1, st2, layer.GetElevation(fid)))
            Next
        Next
        Return blocks.OrderBy(Function(b) b.Item1).ToList
    End Function

    Private Function XSsCrossing(layer As ObstructionAreaLayer, fids As IEnumerable(Of Integer)) As List(Of Integer)
        Dim xsids As New HashSet(Of Integer)
        For Each fid In fids
            Dim pgon As Polygon = layer.Polygon(fid)
            For Each xsid In XS.SpatialQueryFIDs(pgon.GetExtent)
                If pgon.EntryExitPoints(XS.GetPolyline(xsid)).Count > 0 Then xsids.Add(xsid)
            Next
        Next
        Return xsids.OrderBy(Function(i) i).ToList
    End Function

End Class
