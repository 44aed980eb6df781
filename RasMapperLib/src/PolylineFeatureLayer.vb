' Holds polyline features and adds vertex Count and Length attribute columns, right-click menu
' entries for terrain profiles, result profile plots and debug offset shapes, and intersection
' queries against other lines. SpatialIntersect and GetSegmentSpatialIndex share one segment
' spatial index. It is built on first use and keyed by (polyline index, segment index) tuples. Any
' feature change or table clear discards it, so the next query rebuilds it from the current
' features. GetPolyline is the single access path the other members use, and it turns non-polyline
' features into the null polyline.
Imports System.Windows.Forms
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Oxy

Public Class PolylineFeatureLayer
    Inherits FeatureLayer
    Implements IProvidePolyline

    ''' <summary>
    ''' Attribute column keys, shared between LoadDefaultAttributeColumns, which creates the
    ''' columns, and ResetFeatureAttributes, which fills them.
    ''' </summary>
    Const sCount = "Count"
    Const sLength = "Length"
    Const sParts = "Parts"

    ''' <summary>
    ''' Cached segment index whose entries are (polyline index, segment index) pairs; Nothing until
    ''' first requested and reset whenever features change or the table is cleared.
    ''' </summary>
    Private _spatialIndexPolylines As SpatialIndex(Of Tuple(Of Integer, Integer))

    Public Overrides Property SimpleFeatureTypeName As String = "Line"
    Public Overrides ReadOnly Property UsesPen As Boolean = True

    Public Sub New()
        MyBase.New("Polyline Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Grayed-out columns hold values derived from the geometry, which ResetFeatureAttributes
        ' rewrites for each feature.
        AddAttributeColumn(sCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sLength, GetType(Double), _featureColumnGroup, DataColumnViewState.GrayedOut)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim options = MyBase.GetStaticPlotOptions()
        options.AddRange(RasMapperLib.Polyline.GetAvailablePlotOptions(SharedData.DebugMode))
        Return options
    End Function

    Default Public ReadOnly Property Polyline(index As Integer) As Polyline
        Get
            Return GetPolyline(index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the shared null polyline instead of Nothing when the feature is not a Polyline, so
    ''' callers such as ResetFeatureAttributes and SpatialIntersect use Count, Length and Segment on
    ''' the result without a null check.
    ''' </summary>
    Public Function GetPolyline(fid As Integer) As Polyline Implements IProvidePolyline.GetPolyline
        Dim pl = TryCast(Me.Feature(fid), Polyline)
        If pl Is Nothing Then
            Return RasMapperLib.Polyline.NullPolyline
        Else
            Return pl
        End If
    End Function

    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As Windows.Forms.ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        Dim pl = GetPolyline(fid)
        Dim cmsTitle = GetCMSTitle(fid)
        Dim tr = GetAssociatedTerrainLayer()
        Dim miSeparator1 As New ToolStripSeparator
        ' The separator is added only when editing is active and a terrain layer exists, keeping
        ' it between the edit entries and the terrain entry.
        If SharedData.RasMapper.IsEditing AndAlso tr IsNot Nothing Then cms.Items.Add(miSeparator1)

        If tr IsNot Nothing Then
            cms.Items.Add("  Plot Terrain Profile", My.Resources.XS_StaElev_16, Sub(ob, ev) Me.PlotDefaultTerrainProfile(tr, fid, Me.SimpleFeatureTypeName & " Profile", cmsTitle))
        End If
        ' Equals compares this layer with the profile line layer, so "Save as Profile Line" is
        ' offered on every polyline layer except the profile line layer itself.
        If Not Equals(SharedData.RasMapper.FeaturesGroup.ProfileLineLayer) Then cms.Items.Add("  Save as Profile Line", Nothing, Sub(ob, ev) SharedData.RasMapper.AddProfileLinePromptNewWorld(pl, Me.GetFeatureName(fid)))
        If SharedData.DebugMode Then
            ' Debug aid that builds three throwaway map layers from this line with offset
            ' arguments 10 and 20: whole-line offset polygons, the matching offset polylines, and
            ' per-segment trapezoidal offset polygons.
            cms.Items.Add("  Generate Offset Features (Debug)", Nothing, Sub(ob, ev)
                                                                             'Debugging
                                                                             Dim offsetPolysLayer1 = New PolygonFeatureLayer("Offset Polygons")
                                                                             Dim pc1 As RasMapperLib.Polygon = Nothing, pd1 As RasMapperLib.Polygon = Nothing
                                                                             pl.GetOffsetPolygons(10, 20, pc1, pd1)
                                                                             offsetPolysLayer1.AddFeature(pc1)
                                                                             offsetPolysLayer1.AddFeature(pd1)
                                                                             SharedData.RasMapper.MapLayersGroup.Nodes.Add(offsetPolysLayer1)
                                                                             Dim pl1 = New PolylineFeatureLayer("Offset Polylines")
                                                                             Dim ptsC2 As PointMs = Nothing, ptsD2 As PointMs = Nothing
                                                                             pl.GetOffsetPolygon(10, 20, ptsC2, ptsD2)
                                                                             pl1.AddFeature(New Polyline(ptsC2))
                                                                             pl1.AddFeature(New Polyline(ptsD2))
                                                                             SharedData.RasMapper.MapLayersGroup.Nodes.Add(pl1)
                                                                             Dim offsetPolysLayer = New PolygonFeatureLayer("Offset Polygons (by segment, trapezoidal)")
                                                                             For s = 0 To pl.SegmentCount - 1
                                                                                 Dim seg = pl.Segment(s)
                                                                                 Dim segpts = New PointMs
                                                                                 segpts.Add(seg.A)
                                                                                 segpts.Add(seg.B)
                                                                                 Dim pc As RasMapperLib.Polygon = Nothing, pd As RasMapperLib.Polygon = Nothing
                                                                                 seg.GetOffsetPolygonsExtendedTrapezoidal(10, 20, pc, pd)
                                                                                 offsetPolysLayer.AddFeature(pc)
                                                                                 offsetPolysLayer.AddFeature(pd)
                                                                             Next
                                                                             SharedData.RasMapper.MapLayersGroup.Nodes.Add(offsetPolysLayer)
                                                                         End Sub)
        End If
        ' Geometry layers get "Result Profile Plots" only when their geometry comes from a result
        ' file; layers that are not geometry layers get RasMapper's generic polyline menu instead.
        If TypeOf Me Is IGeometryLayer Then
            If (DirectCast(Me, IGeometryLayer).Geometry.IsResultFile) Then
                Dim miUnsteadyPlot = DirectCast(cms.Items.Add("  Result Profile Plots", Nothing), ToolStripMenuItem)

                Dim dynMaps2 = SharedData.RasMapper.GetAllCheckedDynamicMaps()

                For Each mapType In Mapping.MapTypes.UnsteadyTypes
                    ' The click handler captures mt and mapsToShow and plots them later, when the
                    ' item is chosen.
                    Dim mt = mapType
                    Dim mapsToShow = dynMaps2.Where(Function(m) m.MapType = mt).ToList
                    Dim plotLayerName = mt.DefaultLayerName
                    If mapsToShow.Count > 0 Then miUnsteadyPlot.DropDownItems.Add(plotLayerName, Nothing, Sub(ob, ev)
                                                                                                              Using New WaitCursor(SharedData.RasMapper)
                                                                                                                  Oxy.LinePlotter.PlotGeneric(pl, mapsToShow, mt.Description & " on '" & cmsTitle & "'")
                                                                                                              End Using
                                                                                                              Me.RASMapperPreferredHighlighting(fid)
                                                                                                          End Sub)
                Next
                ' When no checked dynamic map matches any unsteady map type, the submenu gets a
                ' disabled placeholder so it is never empty.
                If miUnsteadyPlot.DropDownItems.Count = 0 Then miUnsteadyPlot.DropDownItems.Add("[No Enabled Maps]").Enabled = False
            End If
        Else
            SharedData.RasMapper.AddPolylineContextMenu(pl, cmsTitle, cms, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Overridable hook behind the "Plot Terrain Profile" menu item; the base version plots the
    ''' simple terrain profile.
    ''' </summary>
    Public Overridable Sub PlotDefaultTerrainProfile(tr As TerrainLayer, fid As Integer, title As String, lineLabel As String)
        PlotSimpleTerrainProfile(tr, fid, title, lineLabel)
    End Sub
    Public Sub PlotSimpleTerrainProfile(tr As TerrainLayer, fid As Integer, plotTitle As String, lineLabel As String)
        If tr Is Nothing Then Return
        Dim pl = GetPolyline(fid)
        Dim trProf = tr.ComputeProfile(pl, Single.NaN)
        ' On a failed profile, the user sees a message and the feature is neither highlighted nor
        ' plotted.
        If trProf Is Nothing Then
            MessageBox.Show("Error cutting terrain profile.")
            Return
        End If
        Me.RASMapperPreferredHighlighting(fid)
        Dim plotXsTerrain = New PlotTimeSeries(plotTitle, SharedData.RasMapper)
        plotXsTerrain.SetProfileSeries(lineLabel, "Station", SharedData.LengthUnits, "Elevation", SharedData.LengthUnits, trProf, OxyPlot.OxyColors.Green)
        plotXsTerrain.Show()
    End Sub

    Public Function GetSegmentSpatialIndex() As SpatialIndex(Of Tuple(Of Integer, Integer))
        ' Builds the index on first call and returns the cached instance after that.
        Return EnsurePolylineSpatialIndex()
    End Function

    ''' <summary>
    ''' Returns the intersections with the other polylines, not including intersections with itself.
    ''' </summary>
    Public Function SpatialIntersect(polyline As Polyline) As List(Of PolylineIntersection)
        ' -1 marks the probe line as not belonging to the layer; it is stored as the B polyline
        ' index of every result.
        Return SpatialIntersect(-1, polyline)
    End Function

    ''' <summary>
    ''' Returns the intersections with the other polylines, not including intersections with itself.
    ''' </summary>
    ''' <param name="polylineIndex">The index of this polyline among other polylines.  If this
    ''' polyline is not part of the set of other polylines, enter -1.</param>
    ''' <param name="polyline">The polyline to be intersected against this layer.</param>
    Public Function SpatialIntersect(polylineIndex As Integer, polyline As Polyline) As List(Of PolylineIntersection)
        ' If no index can be built, the result is an empty list rather than Nothing.
        Dim spatialIndex = EnsurePolylineSpatialIndex()
        Dim results = New List(Of PolylineIntersection)
        If spatialIndex Is Nothing Then Return results

        ' Caches the last fetched layer polyline, so consecutive index hits on the same feature
        ' reuse it instead of calling GetPolyline again.
        Dim otherPolyline As Polyline = Nothing
        Dim lastBPolylineIndex = -1
        For i As Integer = 0 To polyline.SegmentCount - 1
            Dim s1 = polyline.Segment(i)
            ' The index can return the same (polyline, segment) pair more than once for one probe
            ' segment. spatialResultHash is recreated for each probe segment, so each pair is
            ' recorded at most once per probe segment.
            Dim spatialIndexResult = spatialIndex.GetElementsWithDupes(s1)
            Dim spatialResultHash = New HashSet(Of Tuple(Of Integer, Integer))
            For n As Integer = 0 To spatialIndexResult.Count - 1
                Dim t = spatialIndexResult(n)
                Dim aPolylineIndex = t.Item1, aSegmentIndex = t.Item2
                If lastBPolylineIndex <> aPolylineIndex Then
                    otherPolyline = GetPolyline(aPolylineIndex)
                    lastBPolylineIndex = aPolylineIndex
                End If
                Dim s2 = otherPolyline.Segment(aSegmentIndex)
                Dim px = 0.0, py = 0.0, fa = 0.0, fb = 0.0
                ' The 1e-6 value is the intersection tolerance. fa is stored as the fraction along
                ' the layer segment s2 and fb as the fraction along the probe segment s1.
                If s2.Intersects(s1, px, py, fa, fb, 0.000001) Then
                    If spatialResultHash.Add(t) Then
                        'Possible intersection found.
                        Dim close = Function(a As Double, b As Double) Math.Abs(a - b) < 0.000001F

                        'This block of code prefers to assign the intersection to an adjacent segment
                        'if its fraction is within a small tolerance of the beginning or ending of the segment.
                        'This prevents noisy cluster of points near a weir or culvert.  However, it may not be always
                        'worth executing this code, if there is a context in which all intersections are desired, even 
                        'if they are within the zero tolerance of a neighboring segment.
                        If close(fa, 1) Then
                            ' Example: the probe crosses feature 7 exactly at the vertex shared by
                            ' segments 3 and 4. If segment 4 was recorded first with fa near 0,
                            ' the hit on segment 3 with fa near 1 is skipped. Whichever neighbour
                            ' is found first is the one kept.
                            If Enumerable.Count(results, Function(int) int.APolylineIndex = aPolylineIndex AndAlso int.ASegmentIndex = aSegmentIndex + 1 AndAlso close(int.AFraction, 0)) > 0 Then
                                Continue For
                            End If
                        ElseIf close(fa, 0) Then
                            If Enumerable.Count(results, Function(int) int.APolylineIndex = aPolylineIndex AndAlso int.ASegmentIndex = aSegmentIndex - 1 AndAlso close(int.AFraction, 1)) > 0 Then
                                Continue For
                            End If
                        End If
                        If close(fb, 1) Then
                            ' The same vertex rule applies to probe segments, but here it matches
                            ' only on the probe segment index and fraction, whichever layer
                            ' feature the earlier result belongs to.
                            If Enumerable.Count(results, Function(int) int.BSegmentIndex = i + 1 AndAlso close(int.BFraction, 0)) > 0 Then
                                Continue For
                            End If
                        ElseIf close(fb, 0) Then
                            If Enumerable.Count(results, Function(int) int.BSegmentIndex = i - 1 AndAlso close(int.BFraction, 1)) > 0 Then
                                Continue For
                            End If
                        End If
                        ' Each result pairs the layer feature and segment (A side) with the probe
                        ' index and segment (B side), each with its fraction along that segment.
                        results.Add(New PolylineIntersection(New PointM(px, py), aPolylineIndex, aSegmentIndex, fa, polylineIndex, i, fb))
                    End If
                End If
            Next
        Next

        ' Sorting by probe segment, then by fraction within it, orders the intersections as they
        ' are met when walking along the probe polyline.
        Return results.OrderBy(Function(int As PolylineIntersection) int.BSegmentIndex).ThenBy(Function(int As PolylineIntersection) int.BFraction).ToList()
    End Function

    Private Function EnsurePolylineSpatialIndex() As SpatialIndex(Of Tuple(Of Integer, Integer))
        If _spatialIndexPolylines Is Nothing Then
            ' Built once from the layer's Polyline features and then kept until OnFeatureChanged
            ' or OnFeatureTableCleared clears it.
            _spatialIndexPolylines = SpatialIndex.GetSegmentSpatialIndex(Me.FeaturesOfType(Of Polyline).ToList, Nothing)
        End If
        Return _spatialIndexPolylines
    End Function

    Public Function CopyToMultiPartPolyline() As Polyline
        ' An empty layer gives Nothing rather than an empty polyline.
        If FeatureCount = 0 Then Return Nothing
        Dim multiPartPl = New PointMs()
        Dim parts = New List(Of Integer)
        For Each pl In Polylines()
            ' parts records where each feature's points start in the combined list. Example:
            ' features with 3 and 4 points give parts {0, 3} over 7 points.
            parts.Add(multiPartPl.Count)
            pl.CopyTo(multiPartPl)
        Next
        Return New Polyline(multiPartPl, parts)
    End Function

    Protected Overrides Sub OnFeatureTableCleared()
        MyBase.OnFeatureTableCleared()
        ' Drops the cached index so the next intersection query rebuilds it from the remaining
        ' features.
        _spatialIndexPolylines = Nothing
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Any feature edit can move segments, so the cached index is discarded and rebuilt on the
        ' next query.
        _spatialIndexPolylines = Nothing
    End Sub

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return New Type() {GetType(Polyline)}.ToList
    End Function

    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        'Update the fields of the feature table
        FeatureRow(fid)(sCount) = GetPolyline(fid).Count
        FeatureRow(fid)(sLength) = GetPolyline(fid).Length
    End Sub

    ''' <summary>
    ''' Set once by SetToNamedEditor; nothing here resets it, and it decides which editor
    ''' GetFeatureEditor creates.
    ''' </summary>
    Protected _overrideNamedEditor As Boolean = False
    Public Sub SetToNamedEditor()
        _overrideNamedEditor = True
    End Sub

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        ' When AllowEditing is False, no editor is created, whatever the named-editor flag says.
        If AllowEditing = False Then Return Nothing
        If _overrideNamedEditor Then
            Return New NamedPolylineFeatureEditor(Me)
        Else
            Return New PolylineFeatureEditor(Me)
        End If
    End Function

    Public Iterator Function Polylines() As IEnumerable(Of Polyline)
        ' Walks feature ids from 0 to FeatureCount - 1 through GetPolyline, so the sequence has
        ' one entry per feature id, in id order.
        For i As Integer = 0 To FeatureCount - 1
            Yield GetPolyline(i)
        Next
    End Function
End Class
