' Presents the connection records of a wrapped StructureLayer as their own polyline layer, and
' forwards geometry, names, widths, profiles, column groups and breakline spacing to that layer.
' The row filter keeps rows whose type attribute is "Connection" or empty. Right-clicking a
' feature adds plot menu entries that call PlotStructureProfile, optionally with the checked
' results that contain a structure of the same name. PlotStructureProfile draws two plots for
' bridge-mode features: an upstream plot and a downstream plot, each with lid, pier and abutment
' polygons added as annotations. Any other feature gets one weir profile drawn over terrain.
' OnStartEditSession and AfterStoppedEditing raise and lower a counter on the wrapped layer, so
' the two calls must come in pairs.
Imports System.Windows.Forms
Imports OxyPlot
Imports RasMapperLib.Mapping
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Oxy
Imports RasMapperLib.Structures


Public Class SA2DStructureLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer
    Implements IVirtualFeatureLayer
    Implements IProvideWidth
    Implements IEnforceBreaklineLayer
    Implements IHasProfileProperties


    ''' <summary>
    ''' Layer name passed to the base constructor.
    ''' </summary>
    Public Const sSA2D As String = "SA/2D Connections"
    ''' <summary>
    ''' Returned through IGeometryLayer.HDFGroupName by HDFGroupNameIGeom.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Structures"

    ''' <summary>
    ''' The wrapped layer that holds the real data. Geometry, the plot option methods,
    ''' OnFeatureRightClicked and PlotDefaultTerrainProfile check it for Nothing; the other members
    ''' dereference it directly.
    ''' </summary>
    Private _structLayer As StructureLayer
    ''' <summary>
    ''' Built lazily on the first call to GetUniqueColumnGroupCopies and never reset here, so later
    ''' calls return the same list.
    ''' </summary>
    Private _uniqueColumnGroups As List(Of DataColumnGroup)

#Region "Properties"
    Dim _SimpleFeatureTypeName As String
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(value As String)
            _SimpleFeatureTypeName = value
        End Set
    End Property

    ''' <summary>
    ''' This field and the flag fields below it are never reassigned, so the overrides act as
    ''' constants. Edit requests go to the parent, the layer shares the parent's source file, and it
    ''' cannot be moved, renamed or removed.
    ''' </summary>
    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Private _CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return _CanMoveToAnotherLevel
        End Get
    End Property

    Private _CanMoveWithinLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return _CanMoveWithinLevel
        End Get
    End Property

    Private _CanRename As Boolean = False
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

    Private _CanRemove As Boolean = False
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return _CanRemove
        End Get
    End Property

    Private _UsesParentSourceFilename As Boolean = True
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return _UsesParentSourceFilename
        End Get
    End Property

    Private _RefreshOnNodeSelection As Boolean = True
    Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean
        Get
            Return _RefreshOnNodeSelection
        End Get
    End Property

    Public Overrides ReadOnly Property FeatureRowFilter() As Predicate(Of DataRow)
        Get
            ' The type cell is read with ToString, so a DBNull cell gives an empty string and the
            ' row is kept. For example, a row typed "Connection" passes, a row with an empty type
            ' passes, and a row with any other type string is excluded.
            Return Function(row As DataRow)
                       If String.IsNullOrEmpty(row(XMLTypeAttr).ToString) Then
                           Return True ' if the class record has no types, treat the classRecord as a generic class and ignore the type
                       End If

                       Return row(XMLTypeAttr).ToString = "Connection"
                   End Function
        End Get

    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            ' The null-conditional returns Nothing when no wrapped layer was supplied.
            Return _structLayer?.Geometry
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so that code typed as this class gets this layer itself.
    ''' </summary>
    Public Shadows ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Exposes the wrapped layer as the source of this virtual layer.
    ''' </summary>
    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _structLayer
        End Get

    End Property

    Public ReadOnly Property NearSpacingColumnName As String Implements IEnforceBreaklineLayer.NearSpacingColumnName
        Get
            ' All six spacing and repeat names come from the wrapped layer through a cast to
            ' IEnforceBreaklineLayer. The cast throws if that layer does not implement the
            ' interface.
            Return CType(_structLayer, IEnforceBreaklineLayer).NearSpacingColumnName
        End Get
    End Property

    Public ReadOnly Property NearSpacingDiskName As String Implements IEnforceBreaklineLayer.NearSpacingDiskName
        Get
            Return DirectCast(_structLayer, IEnforceBreaklineLayer).NearSpacingDiskName
        End Get
    End Property

    Public ReadOnly Property FarSpacingColumnName As String Implements IEnforceBreaklineLayer.FarSpacingColumnName
        Get
            Return DirectCast(_structLayer, IEnforceBreaklineLayer).FarSpacingColumnName
        End Get
    End Property

    Public ReadOnly Property FarSpacingDiskName As String Implements IEnforceBreaklineLayer.FarSpacingDiskName
        Get
            Return DirectCast(_structLayer, IEnforceBreaklineLayer).FarSpacingDiskName
        End Get
    End Property

    Public ReadOnly Property NearRepeatsColumnName As String Implements IEnforceBreaklineLayer.NearRepeatsColumnName
        Get
            Return DirectCast(_structLayer, IEnforceBreaklineLayer).NearRepeatsColumnName
        End Get
    End Property

    Public ReadOnly Property NearRepeatsDiskName As String Implements IEnforceBreaklineLayer.NearRepeatsDiskName
        Get
            Return DirectCast(_structLayer, IEnforceBreaklineLayer).NearRepeatsDiskName
        End Get
    End Property

    ReadOnly Property HDFGroupNameIGeom As String Implements IGeometryLayer.HDFGroupName
        Get
            ' Named differently from the shared constant it returns, so the two members can
            ' coexist in the class.
            Return SA2DStructureLayer.HDFGroupName
        End Get
    End Property

    Public ReadOnly Property CountAttributeName As String
        Get
            Return "Connection Count"
        End Get
    End Property

#End Region


    Public Sub New(ByVal structLayer As StructureLayer)
        MyBase.New(sSA2D)
        ' Used in menu text ("  Plot SA2D Conn Data") and in plot titles built by
        ' OnFeatureRightClicked.
        SimpleFeatureTypeName = "SA2D Conn"
        _structLayer = structLayer
        ' GetStaticPlotOptions and GetDefaultPlotOptions read _structLayer, so it must be assigned
        ' before these calls. Each returned list includes the appended "Plot Breach" option.
        AvailablePlotOptions = New PlotOptionCollection
        Dim plotoptions As IList(Of PlotOption) = GetStaticPlotOptions()
        If plotoptions IsNot Nothing Then
            For Each po As PlotOption In plotoptions
                AvailablePlotOptions.Add(po)
            Next


        End If
        Dim defaults = GetDefaultPlotOptions()
        For Each po As PlotOption In defaults
            SelectedPlotOptions.Add(po)
        Next
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        ' The "Plot Width" override draws each polyline as a polygon from the "Weir Width"
        ' attribute before normal rendering. Symbology is passed as a lambda, so the current
        ' setting is read at render time.
        Dim widthRenderer As New RenderPolylineAsPolygonModifier(Of SA2DStructureLayer)(Me, {"Weir Width"}, True, Function() SharedData.LayerSymbology.StructuresWidth)
        SetRenderOverride("Plot Width", widthRenderer, FeatureLayer.RenderOverrideType.BeforeNormalRender)
        Dim errorRenderer As New RenderBreachesOnStructure(Of SA2DStructureLayer)(Me, Function() SharedData.LayerSymbology.Errors)
        ' The "Plot Breach" key matches the option that GetStaticPlotOptions and
        ' GetDefaultPlotOptions append, so this override is tied to that option. It draws after
        ' the normal render.
        SetRenderOverride("Plot Breach", errorRenderer, FeatureLayer.RenderOverrideType.AfterNormalRender)

    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of RasMapperLib.PlotOption)
        Dim options As List(Of RasMapperLib.PlotOption)
        ' The list comes from the wrapped layer when one exists and from the base class otherwise,
        ' and each call then appends one "Plot Breach" entry.
        If _structLayer Is Nothing Then
            options = MyBase.GetStaticPlotOptions()
        Else
            options = _structLayer.GetStaticPlotOptions()
        End If
        options.Add(New PlotOption("Plot Breach", "", False))
        Return options
    End Function

    ''' <summary>
    ''' Mirrors GetStaticPlotOptions: the list comes from the same source and one "Plot Breach"
    ''' entry is appended.
    ''' </summary>
    Public Overrides Function GetDefaultPlotOptions() As List(Of RasMapperLib.PlotOption)
        Dim options As List(Of RasMapperLib.PlotOption)
        If _structLayer Is Nothing Then
            options = MyBase.GetDefaultPlotOptions()
        Else
            options = _structLayer.GetDefaultPlotOptions()
        End If
        options.Add(New PlotOption("Plot Breach", "", False))
        Return options
    End Function


    ''' <summary>
    ''' Add a plot profile option to the CMS for feature fid
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <param name="cms"></param>
    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        ' Structure-specific items are added after the base items; the plot entries below are then
        ' inserted at the title index.
        If Not _structLayer Is Nothing Then
            _structLayer.StructureLayerBaseRightClick(Me, fid, hitPt, cms)
        End If
        Dim lastTitIndex As Integer = GetCMSTitleIndex(fid, cms)
        Dim sTitle As String = "  Plot " + Me.SimpleFeatureTypeName.ToString() + " Data"

        ' Without a RasMapper host no plot entries are added, although the base and structure
        ' items remain.
        If SharedData.RasMapper Is Nothing Then
            Return
        End If
        ' A plain geometry file gets a single entry, and passing Nothing as results plots the
        ' geometry only.
        If Not Geometry.IsResultFile Then
            Dim CMSItem As New ToolStripMenuItem(sTitle, My.Resources.XS_StaElev_16, Sub(ob As Object, ev As EventArgs) PlotStructureProfile(fid, SimpleFeatureTypeName & " Profile", GetCMSTitle(fid), Nothing))
            cms.Items.Insert(lastTitIndex, CMSItem)
        Else
            Dim resultsWithGeom As New List(Of RASResults)
            ' For results files, only the results currently checked in the host are considered.
            resultsWithGeom = SharedData.RasMapper.GetAllCheckedResults()

            If resultsWithGeom.Count > 0 Then
                Dim rasStructsWithFid As New List(Of RASResults)

                ' A result qualifies when its geometry has an SA2D structure whose name equals
                ' this feature's name. Matching is by name, not by fid.
                For Each rr In resultsWithGeom
                    Dim sa2dFIDS = rr.Geometry.SA2DStructures.FilteredFIDS
                    Dim addMe = False
                    For Each sa2d As Integer In sa2dFIDS
                        If rr.Geometry.SA2DStructures.GetFeatureName(sa2d) = Me.GetFeatureName(fid) Then
                            addMe = True
                            Exit For
                        End If
                    Next
                    If addMe Then
                        rasStructsWithFid.Add(rr)
                    End If
                Next

                ' The parent item plots every qualifying result together; its drop-down receives
                ' one entry per qualifying result.
                Dim plotAll As ToolStripMenuItem = New ToolStripMenuItem(sTitle & "  (All Enabled Results)", My.Resources.XS_StaElev_16, Sub(ob As Object, ev As EventArgs) PlotStructureProfile(fid, SimpleFeatureTypeName & " Profile", GetCMSTitle(fid), rasStructsWithFid))
                cms.Items.Insert(lastTitIndex, plotAll)
                ' Repeats the same name test per result. rr is declared inside the loop body, so
                ' each lambda captures its own result.
                For i As Integer = 0 To resultsWithGeom.Count - 1
                    Dim rr As RASResults = resultsWithGeom(i)
                    Dim sa2dFIDS = rr.Geometry.SA2DStructures.FilteredFIDS
                    For Each sa2d As Integer In sa2dFIDS
                        If rr.Geometry.SA2DStructures.GetFeatureName(sa2d) = Me.GetFeatureName(fid) Then
                            plotAll.DropDownItems.Add(rr.Name, Nothing, Sub(ob As Object, ev As EventArgs) PlotStructureProfile(fid, SimpleFeatureTypeName & " Profile", GetCMSTitle(fid), {rr}.ToList()))
                            Exit For
                        End If
                    Next
                Next

            Else
                ' A results file with no checked results falls back to the geometry-only entry.
                Dim CMSItem As New ToolStripMenuItem(sTitle, My.Resources.XS_StaElev_16, Sub(ob As Object, ev As EventArgs) PlotStructureProfile(fid, SimpleFeatureTypeName & " Profile", GetCMSTitle(fid), Nothing))
                cms.Items.Insert(lastTitIndex, CMSItem)
            End If
        End If

    End Sub

    Public Overrides Sub PlotDefaultTerrainProfile(tr As TerrainLayer, fid As Integer, title As String, lineLabel As String)
        ' Without a wrapped layer the base terrain profile is drawn; otherwise the wrapped layer
        ' draws it.
        If _structLayer Is Nothing Then
            MyBase.PlotDefaultTerrainProfile(tr, fid, title, lineLabel)
            Return
        End If
        _structLayer.PlotDefaultTerrainProfile(tr, fid, title, lineLabel)
    End Sub

    ''' <summary>
    ''' Two forms of this method exist for right-click Plotting from both the
    ''' layer containers and from the TerrainEditForm
    ''' but the rationale for plotting the data is the same
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <param name="results"></param>
    Public Sub PlotStructureProfile(fid As Integer, ByVal title As String, lineLabel As String, Optional results As List(Of RASResults) = Nothing)
        ' Both computers start out producing empty plottables and are handed, along with the
        ' result maps, maxAllowableLidLowering and LIDOP, to GetOutletOxyComputers.
        Dim usOP As Func(Of OxyPlottables) = Function() New OxyPlottables
        Dim dsOP As Func(Of OxyPlottables) = Function() New OxyPlottables
        Dim resMapsList As List(Of RASResultsMap) = Nothing
        Dim maxAllowableLidLowering As Double = Double.MaxValue

        If results IsNot Nothing Then
            For Each r As RASResults In results
                ' Uses the first existing elevation map of each result, or builds a new elevation
                ' map when none exists. resMapsList stays Nothing when results is Nothing.
                Dim resMap As RASResultsMap = (From resultMapp As RASResultsMap In r.FindAllMaps Where resultMapp.MapType = MapTypes.Elevation).FirstOrDefault
                If resMap Is Nothing Then
                    resMap = New RASResultsMap(r, MapTypes.Elevation)
                End If
                If resMapsList Is Nothing Then resMapsList = New List(Of RASResultsMap)
                resMapsList.Add(resMap)
            Next
        End If

        Dim LIDOP As Func(Of OxyPlottables) = Nothing

        Me._structLayer.GetOutletOxyComputers(fid, StructureLayer.StructureType.Connection, usOP, dsOP, resMapsList, maxAllowableLidLowering, LIDOP)
        ' Bridge-mode features get separate upstream and downstream plots with deck and pier
        ' drawings; all others get one weir-with-terrain plot.
        If GetIsBridge(fid) Then
            ' Piers and abutments are read once and captured by the annotation builder, which runs
            ' for both sides.
            Dim piers = _structLayer.GetPiers(fid)
            Dim Abuts = _structLayer.GetAbutments(fid)
            Const weirLineThickness As Integer = 3
            ' Each side gets its own payload list holding one dark-gray weir series whose profile
            ' comes from the wrapped layer.
            Dim userDefinedWeirPayloadListUpstream As New List(Of LinePlotter.ProfileWithTerrainPayload)
            Dim payLoad As New LinePlotter.ProfileWithTerrainPayload
            payLoad = New LinePlotter.ProfileWithTerrainPayload
            payLoad.GetProfileFunc = AddressOf _structLayer.GetBridgeUpstreamWeirProfile
            payLoad.SeriesName = "U/S User-Defined Weir"
            payLoad.SeriesColor = OxyColors.DarkGray
            payLoad.StrokeThickness = weirLineThickness
            userDefinedWeirPayloadListUpstream.Add(payLoad)

            Dim userDefinedWeirPayloadListDownstream As New List(Of LinePlotter.ProfileWithTerrainPayload)
            payLoad = New LinePlotter.ProfileWithTerrainPayload
            payLoad.GetProfileFunc = AddressOf _structLayer.GetBridgeDownstreamWeirProfile
            payLoad.SeriesName = "D/S User-Defined Weir"
            payLoad.SeriesColor = OxyColors.DarkGray
            payLoad.StrokeThickness = weirLineThickness
            userDefinedWeirPayloadListDownstream.Add(payLoad)

            ' Walks the bottom profile right to left between the top profile's last and first
            ' stations, so the points come back in descending station order. For example, with top
            ' stations 10..50 and bottom stations 0, 20, 40 and 60, the walk emits 50, 40, 20 and
            ' 10. Station 60 is skipped, and the walk stops at 0.
            Dim buildLidPointsForBottomProfile As Func(Of Profile, Profile, List(Of DataPoint)) = Function(topProfile As Profile, bottomProfile As Profile)
                Dim lidPoints As New List(Of DataPoint)
                Dim stn As Single = topProfile(topProfile.Count - 1).X
                lidPoints.Add(New DataPoint(stn, bottomProfile.Query(stn)))
                For j As Integer = bottomProfile.Count - 1 To 0 Step -1
                    ' Only stations strictly below the last one emitted are taken, which keeps the
                    ' stations strictly decreasing and skips duplicates.
                    If Not (bottomProfile(j).X >= stn) Then
                        If bottomProfile(j).X <= topProfile(0).X Then
                            Exit For
                        End If
                        stn = bottomProfile(j).X
                        lidPoints.Add(New DataPoint(stn, bottomProfile.Query(stn)))
                    End If
                Next
                stn = topProfile(0).X
                lidPoints.Add(New DataPoint(stn, bottomProfile.Query(stn)))
                Return lidPoints
            End Function

            ' Lid points run left to right, and the bottom points returned by the helper run back
            ' right to left, so together they close one ring. The ring is filled white and drawn
            ' below the series.
            Dim buildLidPoly As Func(Of Profile, Profile, OxyPlot.Annotations.PolygonAnnotation) = Function(lidProfile As Profile, bottomProfile As Profile)
                Dim poly As New OxyPlot.Annotations.PolygonAnnotation
                poly.Fill = OxyColors.White
                poly.Layer = OxyPlot.Annotations.AnnotationLayer.BelowSeries
                For i As Integer = 0 To lidProfile.Count - 1
                    poly.Points.Add(New DataPoint(lidProfile(i).X, lidProfile(i).Y))
                Next
                poly.Points.AddRange(buildLidPointsForBottomProfile.Invoke(lidProfile, bottomProfile))
                Return poly

            End Function

            ' Returns an empty list when piers, the lid or the ground profile is Nothing. In that
            ' case abutments are not drawn either, because they are built inside the same check.
            Dim bridgeAbutsAndPiersOxyAnnotations As Func(Of Boolean, Profile, Profile, List(Of OxyPlot.Annotations.Annotation)) = Function(isUpstream As Boolean, lidProfile As Profile, groundProfile As Profile)
                Dim pierAnnotations As New List(Of OxyPlot.Annotations.Annotation)

                If (piers IsNot Nothing) AndAlso (lidProfile IsNot Nothing) AndAlso
                    (groundProfile IsNot Nothing) Then
                    ' After the loop, topOfPiers is the lowest elevation of the ground and every
                    ' pier on this side, and topOfLid is the highest elevation of the lid and
                    ' every pier.
                    Dim topOfPiers As Single = groundProfile.MinElevation()
                    Dim topOfLid As Single = lidProfile.MaxElevation()
                    For i As Integer = 0 To piers.Count - 1
                        Dim pier As PierData = piers(i)
                        Dim pierProfile As Profile
                        If isUpstream Then
                            pierProfile = pier.UpstreamProfile
                        Else
                            pierProfile = pier.DownstreamProfile
                        End If

                        If pierProfile.MaxElevation > topOfLid Then topOfLid = pierProfile.MaxElevation()
                        If pierProfile.MinElevation() < topOfPiers Then topOfPiers = pierProfile.MinElevation()
                    Next

                    ' Closes the lid line with two points 1 unit above topOfLid, giving the region
                    ' above the lid. For example, a lid from station 0 to 100 with topOfLid 30
                    ' gains (100,31) and (0,31).
                    Dim lidPline As Polyline = lidProfile.AsPolyline()
                    Dim lidPts As PointMs = lidPline.CopyPoints()
                    lidPts.Add(lidPline.LastPointM.X, topOfLid + 1)
                    lidPts.Add(lidPline.FirstPointM.X, topOfLid + 1)
                    Dim polyOfBridgeOpening As Polygon = New Polygon(lidPts)

                    Dim groundPline As PointMs = groundProfile.AsPolyline().CopyPoints()
                    groundPline.Add(groundPline.LastPointM.X, topOfPiers - 1)
                    groundPline.Add(groundPline.FirstPointM.X, topOfPiers - 1)

                    Dim topOfGroundPoly As Polygon = New Polygon(groundPline)
                    ' Adds each polygon twice: as a dark-gray fill and as a black 2-pixel outline
                    ' over the same vertices, both drawn below the series.
                    Dim addPoly As Action(Of Polygon) = Sub(polyg As Polygon)

                        Dim oxyPoly As New OxyPlot.Annotations.PolygonAnnotation()
                        Dim oxyline As New OxyPlot.Annotations.PolylineAnnotation()
                        oxyPoly.Fill = OxyColors.DarkGray
                        oxyPoly.Layer = OxyPlot.Annotations.AnnotationLayer.BelowSeries
                        oxyline.StrokeThickness = 2
                        oxyline.Layer = OxyPlot.Annotations.AnnotationLayer.BelowSeries
                        oxyline.LineStyle = OxyPlot.LineStyle.Solid
                        oxyline.Color = OxyColors.Black
                        For i As Integer = 0 To polyg.Count - 1
                            oxyPoly.Points.Add(New DataPoint(polyg(i).X, polyg(i).Y))
                            oxyline.Points.Add(New DataPoint(polyg(i).X, polyg(i).Y))
                        Next
                        pierAnnotations.Add(oxyPoly)
                        pierAnnotations.Add(oxyline)
                    End Sub

                    ' Despite its name, this list holds the abutment polygons after clipping. The
                    ' list is also used as clip shapes for every pier slice.
                    Dim pierOnlyPolys As New List(Of Polygon)
                    If (Abuts IsNot Nothing) Then
                        For i As Integer = 0 To Abuts.Count - 1
                            Dim abutData = Abuts(i)
                            Dim abutProfile As Profile
                            If isUpstream Then
                                abutProfile = abutData.UpstreamProfile
                            Else
                                abutProfile = abutData.DownstreamProfile
                            End If
                            ' The abutment profile is closed straight down to topOfPiers at its
                            ' first and last stations. Empty profiles are skipped, and a Nothing
                            ' clip result is dropped.
                            Dim ptList As New PointMs
                            For x As Integer = 0 To abutProfile.Count - 1
                                ptList.Add(abutProfile(x).ToPointM)
                            Next
                            If ptList.Count = 0 Then Continue For
                            ptList.Add(New PointM(abutProfile.LastStation(), topOfPiers))
                            ptList.Add(New PointM(abutProfile.FirstStation, topOfPiers))
                            Dim abutPoly As New Polygon(ptList)
                            Dim newClipPoly As Polygon = GeoProcessing.ClipPolygon(New List(Of Polygon) From {topOfGroundPoly}, abutPoly, 1000)
                            If (newClipPoly IsNot Nothing) Then
                                pierOnlyPolys.Add(newClipPoly)
                            End If
                        Next
                    End If

                    'Create pier polygons.
                    For i As Integer = 0 To piers.Count - 1
                        Dim pier = piers(i)
                        Dim pierStn As Single
                        Dim pierProfile As Profile
                        If isUpstream Then
                            pierStn = pier.UpstreamStation
                            pierProfile = pier.UpstreamProfile
                        Else
                            pierStn = pier.DownstreamStation
                            pierProfile = pier.DownstreamProfile
                        End If

                        If pierProfile.Count = 0 Then Continue For
                        ' Pier profile X values are widths centred on the pier station. For
                        ' example, a station of 50 and a last width of 4 give 48..52.
                        Dim leftStn As Single = pierStn - pierProfile(pierProfile.Count - 1).X / 2
                        Dim rightStn As Single = pierStn + pierProfile(pierProfile.Count - 1).X / 2

                        Dim nJoinedAbuts As Integer = 0

                        ' Walking backwards, this counts each point whose width is smaller than
                        ' the width of the point after it. For widths 2, 2, 3 the count is 1,
                        ' which becomes 3. A point is then appended at the last width, at the
                        ' highest lid elevation between leftStn and rightStn.
                        If pierProfile.Count >= 2 Then
                            Dim lastX = pierProfile.LastStation()
                            For j As Integer = pierProfile.Count - 1 To 0 Step -1
                                If lastX > pierProfile(j).X Then nJoinedAbuts += 1
                                lastX = pierProfile(j).X
                            Next
                            If nJoinedAbuts > 0 Then
                                nJoinedAbuts += 2
                                Dim newElev = lidProfile.GetHighestElevInSubsection(leftStn, rightStn)
                                pierProfile.Add(pierProfile.LastStation(), newElev)
                            End If
                        End If

                        Dim lidWidthOnlyProf As New Profile
                        lidWidthOnlyProf.Add(New Point2D(leftStn, pierProfile(pierProfile.Count - 1).Y))
                        lidWidthOnlyProf.Add(New Point2D(rightStn, pierProfile(pierProfile.Count - 1).Y))
                        ' A flat line across the top width is merged with the lid, taking the
                        ' lower elevation, and trimmed to the pier span. The result is the top
                        ' edge of the first slice.
                        lidWidthOnlyProf = lidProfile.MergeTakeLower(lidWidthOnlyProf).GetSubsectionProfileRespectBounds(lidWidthOnlyProf.FirstStation, lidWidthOnlyProf.LastStation())

                        Dim nonAbutPier As Polygon = Nothing
                        Dim joinedAbuts As Polygon = Nothing

                        ' Builds one slice per pier point from the top down, plus a final slice
                        ' for z = -1 that uses the first width and goes down to the lower of the
                        ' lid and ground lows. For example, with points (4,10),(2,20) at station
                        ' 50, the slices are 49..51 down to 20, 48..52 down to 10, and a last one
                        ' below 10.
                        For z As Integer = pierProfile.Count - 1 To -1 Step -1
                            Dim pierPts As New PointMs

                            Dim lsta As Single
                            Dim rsta As Single
                            Dim bsta As Single
                            If z >= 0 Then
                                lsta = pierStn - pierProfile(z).X / 2
                                rsta = pierStn + pierProfile(z).X / 2
                                bsta = pierProfile(z).Y
                            Else
                                lsta = pierStn - pierProfile(0).X / 2
                                rsta = pierStn + pierProfile(0).X / 2
                                Dim lidLowPtInSubsect = lidWidthOnlyProf.GetLowestElevInSubsection(lsta, rsta)
                                Dim groundLowPtInSubsect = groundProfile.GetLowestElevInSubsection(lsta, rsta)
                                bsta = Math.Min(lidLowPtInSubsect, groundLowPtInSubsect)
                            End If
                            Dim pierOnly As New Profile
                            pierOnly.Add(New Point2D(lsta, bsta))
                            pierOnly.Add(New Point2D(rsta, bsta))

                            For g As Integer = 0 To lidWidthOnlyProf.Count - 1
                                pierPts.Add(New PointM(lidWidthOnlyProf(g).X, lidWidthOnlyProf(g).Y))
                            Next

                            pierPts.Add(New PointM(rsta, bsta))
                            pierPts.Add(New PointM(lsta, bsta))

                            Dim pierPoly As Polygon = New Polygon(pierPts)

                            Dim clipPolyList As New List(Of Polygon) From {polyOfBridgeOpening, topOfGroundPoly}
                            clipPolyList.AddRange(pierOnlyPolys)

                            ' Each slice is clipped against the region above the lid, the region
                            ' below ground and the abutments. A Nothing result skips the slice and
                            ' leaves the previous top edge in place.
                            Dim pierAbutPoly As Polygon = GeoProcessing.ClipPolygon(clipPolyList, pierPoly, 1000)
                            If pierAbutPoly Is Nothing Then
                                Continue For
                            End If

                            ' The bottom of this slice becomes the top edge of the next slice.
                            lidWidthOnlyProf = pierOnly
                            ' The first nJoinedAbuts slices that survive clipping are merged into
                            ' joinedAbuts; later slices are merged into nonAbutPier.
                            If nJoinedAbuts > 0 Then
                                If joinedAbuts Is Nothing Then
                                    joinedAbuts = pierAbutPoly
                                Else
                                    joinedAbuts = GeoProcessing.MergePolygons({joinedAbuts, pierAbutPoly}, 1000)
                                End If
                                nJoinedAbuts = nJoinedAbuts - 1
                            Else
                                If nonAbutPier Is Nothing Then
                                    nonAbutPier = pierAbutPoly
                                Else
                                    nonAbutPier = GeoProcessing.MergePolygons({nonAbutPier, pierAbutPoly}, 1000)
                                End If
                            End If
                            ' Stops as soon as a slice bottom reaches the lowest ground elevation
                            ' in its span.
                            If bsta <= (groundProfile.GetLowestElevInSubsection(lsta, rsta)) Then
                                Exit For
                            End If
                        Next
                        If nonAbutPier IsNot Nothing Then
                            addPoly(nonAbutPier)

                        End If
                        If joinedAbuts IsNot Nothing Then
                            addPoly(joinedAbuts)
                        End If
                    Next
                    ' Abutment polygons are added once, after all piers.
                    For i As Integer = 0 To pierOnlyPolys.Count - 1
                        addPoly(pierOnlyPolys(i))
                    Next

                End If

                Return pierAnnotations
            End Function

            ' Upstream order: merge the LIDOP output, add the user-defined weir, then append the
            ' lid polygon and then the pier and abutment annotations. The bridge upstream profile
            ' serves as the bottom profile for the lid polygon and as the ground for the piers.
            usOP = LinePlotter.CombineComputers({usOP, LIDOP})

            Dim usWLidPrf = _structLayer.GetBridgeUpstreamProfile(fid)
            _structLayer.AddUserDefinedWeirToPayloadList(fid, maxAllowableLidLowering, LIDOP, userDefinedWeirPayloadListUpstream, usOP, _structLayer.GetBridgeUpstreamWeirProfile(fid), usWLidPrf)

            Dim usLidProfile = _structLayer.GetBridgeUpstreamLidProfile(fid)
            Dim upstreamPoly = buildLidPoly.Invoke(usLidProfile, usWLidPrf)
            usOP = LinePlotter.AppendAnnotationsToComputer(usOP, {upstreamPoly})
            usOP = LinePlotter.AppendAnnotationsToComputer(usOP, bridgeAbutsAndPiersOxyAnnotations.Invoke(True, usLidProfile, usWLidPrf))

            ' The downstream side repeats the upstream steps with the downstream profiles and the
            ' same LIDOP.
            dsOP = LinePlotter.CombineComputers({dsOP, LIDOP})

            Dim dsWLidPrf = _structLayer.GetBridgeDownstreamProfile(fid)
            _structLayer.AddUserDefinedWeirToPayloadList(fid, maxAllowableLidLowering, LIDOP, userDefinedWeirPayloadListDownstream, dsOP, _structLayer.GetBridgeDownstreamWeirProfile(fid), _structLayer.GetBridgeDownstreamProfile(fid))
            Dim dsLidProfile = _structLayer.GetBridgeDownstreamLidProfile(fid)
            Dim downstreamPoly = buildLidPoly.Invoke(dsLidProfile, dsWLidPrf)
            dsOP = LinePlotter.AppendAnnotationsToComputer(dsOP, {downstreamPoly})
            dsOP = LinePlotter.AppendAnnotationsToComputer(dsOP, bridgeAbutsAndPiersOxyAnnotations.Invoke(False, dsLidProfile, dsWLidPrf))

            ' Produces two separate plot windows, titled with the feature title plus "(Upstream)"
            ' or "(Downstream)".
            LinePlotter.PlotProfiles(Of SA2DStructureLayer)(Me, fid, userDefinedWeirPayloadListUpstream, GetCMSTitle(fid) & " (Upstream)", usOP)
            LinePlotter.PlotProfiles(Of SA2DStructureLayer)(Me, fid, userDefinedWeirPayloadListDownstream, GetCMSTitle(fid) & " (Downstream)", dsOP)
        Else
            Dim weirPayLoadList As New List(Of LinePlotter.ProfileWithTerrainPayload)
            ' Non-bridge features combine the upstream and downstream computers into one. The weir
            ' is added with Nothing profiles, and the result is plotted over terrain.
            Dim compu As Func(Of OxyPlottables) = LinePlotter.CombineComputers({usOP, dsOP})
            _structLayer.AddUserDefinedWeirToPayloadList(fid, maxAllowableLidLowering, LIDOP, weirPayLoadList, compu, Nothing, Nothing)
            LinePlotter.PlotProfilesWithTerrain(Of SA2DStructureLayer)(Me, fid, weirPayLoadList, GetCMSTitle(fid) + " Weir Profile", compu)
        End If

    End Sub


#Region "Saving and Loading"

    ''' <summary>
    ''' Both bodies are empty, so loading or saving through IGeometryLayer on this layer reads and
    ''' writes nothing.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    End Sub

    Public Overrides Function GetUniqueColumnGroups() As System.Collections.Generic.List(Of DataColumnGroup)
        Return _structLayer.GetUniqueColumnGroups
    End Function

    Public Overrides Function GetUniqueColumnGroupCopies() As List(Of DataColumnGroup)
        If _uniqueColumnGroups Is Nothing Then
            ' Only on the first call, the wrapped layer's copies are taken. The six named groups
            ' are made visible, every other group is hidden, and the list is cached. Later changes
            ' to the wrapped layer's groups are not picked up.
            Dim duplicateSASeparator As List(Of DataColumnGroup) = _structLayer.GetUniqueColumnGroupCopies()
            _uniqueColumnGroups = New List(Of DataColumnGroup)
            For Each dcg As DataColumnGroup In duplicateSASeparator
                If dcg.DisplayName = "Connection Information" OrElse
                    dcg.DisplayName = "Geospatial Relevant" OrElse
                    dcg.DisplayName = "Upstream Information" OrElse
                    dcg.DisplayName = "Downstream Information" OrElse
                    dcg.DisplayName = "Breakline Spacing" OrElse
                    dcg.DisplayName = "Mode" Then

                    dcg.IsVisible = True
                Else
                    dcg.IsVisible = False
                End If
                _uniqueColumnGroups.Add(dcg)
            Next

        End If
        Return _uniqueColumnGroups
    End Function

    Public Overrides Function GetFeatureDisplayLabel(fid As Integer) As String
        Return _structLayer.GetFeatureDisplayLabel(fid)
    End Function

    Protected Overrides Function GetBalloonText(fid As Integer) As String
        ' The balloon shows the same text used as the context-menu title.
        Return GetCMSTitle(fid)

    End Function

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        ' The wrapped layer supplies the editor, built around this layer.
        Return _structLayer.GetDerivedFeatureEditor(Me)
    End Function
    ''' <summary>
    ''' Clone the SA2DStructureLayer
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Clone() As Object
        ' The new StructureLayer is built on the wrapped layer's FeatureTable. Each editable
        ' feature of this layer is saved into it at the same index; features that are not editable
        ' are left unset.
        Dim newStructLayer As New StructureLayer(_structLayer.FeatureTable)
        For i As Integer = 0 To FeatureCount - 1
            Dim ft = [Feature](i)
            If TypeOf ft Is IEditableFeature Then
                newStructLayer.SetFeature(i, CType(ft, IEditableFeature)?.Save())
            End If
        Next
        Return New SA2DStructureLayer(newStructLayer)
    End Function

    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        ' A counter rather than a flag, so overlapping sessions each add one. Every start must be
        ' matched by AfterStoppedEditing.
        _structLayer.IsEditingDataSemaphore += 1
    End Sub

    Public Overrides Sub AfterStoppedEditing()
        MyBase.AfterStoppedEditing()
        ' Undoes the increment made in OnStartEditSession, then clears the selection.
        _structLayer.IsEditingDataSemaphore -= 1
        Me.SelectedFeatures.ClearSelection()
    End Sub

#End Region

#Region "IGeometryLayer"

    Public Function GetIsBridge(ByVal fid As Integer) As Boolean
        ' A feature counts as a bridge only when its mode string is exactly "Bridge Opening".
        Return _structLayer.GetMode(fid) = "Bridge Opening"

    End Function

    Public Function GetIsInternal(fid As Integer) As Boolean
        ' Internal means both ends are 2D and name the same area. For example, US "2D" in area A
        ' and DS "2D" in area A is internal, while area A to area B is not.
        Return _structLayer.GetUSType(fid) = "2D" AndAlso _structLayer.GetDSType(fid) = "2D" AndAlso _structLayer.GetUSSA2DName(fid) = _structLayer.GetDSSA2DName(fid)
    End Function

    ' Begin IProvideWidth implementation
    Function GetWidth(fid As Integer) As Single Implements IProvideWidth.GetWidth
        ' Delegated to the wrapped layer's IProvideWidth implementation.
        Return CType(_structLayer, IProvideWidth).GetWidth(fid)

    End Function
    ' End IProvideWidth implementation

    'Begin IHasProfileProperties

    ''' <summary>
    ''' Return Profile for structure at xsid (index into element of Profiles HDF5 table) 
    ''' Only used for Cross Sections.
    ''' </summary>
    ''' <param name="xsid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks> 
    Function GetProfile(ByVal xsid As Integer) As Profile Implements IHasProfileProperties.GetProfile
        ' The profile methods below all pass straight through to the wrapped layer cast to
        ' IHasProfileProperties.
        Return CType(_structLayer, IHasProfileProperties).GetProfile(xsid)
    End Function

    ''' <summary>
    ''' Set Profile  for xsid (index into element of Profiles HDF5 table)
    ''' </summary>
    ''' <param name="xsid">ID of table to save</param>
    ''' <param name="pf">Profile to save to table</param>
    ''' <remarks>
    ''' Profiles HDF5 tables are established in this fashion:
    ''' The base Profiles table contains the pointer (long) of the datasets for X and Y coordinates which are stored in XSProflesX and XSProfilesY
    ''' </remarks>
    Sub SetProfile(ByVal xsid As Integer, ByVal pf As Profile) Implements IHasProfileProperties.SetProfile
        CType(_structLayer, IHasProfileProperties).SetProfile(xsid, pf)
    End Sub
    ''' <summary>
    '''     Get ProfileInfo instance for XS index xsid
    ''' </summary>
    ''' <param name="xsid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks> 
    Public Function GetProfileProperties(ByVal xsid As Integer) As IProfileInfo Implements IHasProfileProperties.GetProfileProperties
        Return CType(_structLayer, IHasProfileProperties).GetProfileProperties(xsid)
    End Function

    Sub SetProfileProperties(ByVal xsid As Integer, pfInfo As IProfileInfo) Implements IHasProfileProperties.SetProfileProperties
        CType(_structLayer, IHasProfileProperties).SetProfileProperties(xsid, pfInfo)
    End Sub

#End Region

#Region "IEditableWithHDFWriting"

    Public Overrides Function GetFeatureName(fid As Integer) As String
        ' Names are read from and written to the wrapped layer, so renames appear in both layers.
        Return _structLayer.GetFeatureName(fid)
    End Function

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        _structLayer.SetFeatureName(fid, newName)
    End Sub

#End Region

End Class
