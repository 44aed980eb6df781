' Shows the inline structures of a StructureLayer as a layer of their own and passes most work on
' to that parent layer: names, labels, widths, profiles, column groups, plot options, the feature
' editor and the terrain profile. The constructor fixes the layer's behaviour flags and fills the
' plot option lists. LoadDefaultAttributeColumns ties the "Plot Width" and "Plot Breach" options
' to custom renderers. FeatureRowFilter keeps only rows typed as inline or with no type. Edit
' sessions raise the parent's editing counter when they start and lower it when they stop, so each
' start must be matched by a stop.
Imports System.ComponentModel
Imports System.Drawing
Imports H5Assist
Imports RasMapperLib.Oxy
Imports RasMapperLib.Mapping
Imports Geospatial.Core
Imports OxyPlot
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Utilities
Imports Geospatial.Rendering

Public Class InlineStructureLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer,
               IVirtualFeatureLayer,
               IProvideWidth,
               IHasProfileProperties


    Public Const sInline = "Inline Structures"
    ''' <summary>
    ''' Shadows the base Layer member and returns this object itself, not a separate inner layer.
    ''' </summary>
    Public Shadows ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property
    ''' <summary>
    ''' Implements IVirtualFeatureLayer by exposing the wrapped StructureLayer as the source of this
    ''' layer's features.
    ''' </summary>
    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _structLayer
        End Get
    End Property

    Public Const HDFGroupName As String = "Geometry/Structures"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property
    Public ReadOnly Property CountAttributeName As String
        Get
            Return "Inline Structure Count"
        End Get
    End Property

#Region "Private variables"
    ''' <summary>
    ''' Set only in the constructor. Many members below use it without a null check, so a null
    ''' parent only works for the members that test for it: plot options, right-click, terrain
    ''' profile and Geometry.
    ''' </summary>
    Private _structLayer As StructureLayer
#End Region

#Region "Public read-only properties"
    ''' <summary>
    ''' The null-conditional operator returns Nothing when no parent structure layer was supplied.
    ''' </summary>
    Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _structLayer?.Geometry
        End Get
    End Property
#End Region

#Region "Construction and initialization"
    Public Sub New(ByVal structLayer As StructureLayer)
        MyBase.New(sInline)
        SimpleFeatureTypeName = "Inline Structure"
        _ForwardEditRequestsToParent = True
        _CanMoveToAnotherLevel = False
        _CanMoveWithinLevel = False
        _CanRename = False
        _CanRemove = False
        _UsesParentSourceFilename = True
        _RefreshOnNodeSelection = True
        ' Must be assigned before the plot option calls below, because GetStaticPlotOptions and
        ' GetDefaultPlotOptions forward to the parent only when this field is set.
        _structLayer = structLayer
        ' AvailablePlotOptions is replaced with a new collection, but SelectedPlotOptions is only
        ' appended to with the default options.
        AvailablePlotOptions = New PlotOptionCollection()
        Dim options As IList(Of PlotOption) = Me.GetStaticPlotOptions()
        If options IsNot Nothing Then
            For Each option1 As PlotOption In options
                AvailablePlotOptions.Add(option1)
            Next
        End If
        Dim options2 As List(Of PlotOption) = Me.GetDefaultPlotOptions()
        For Each option2 As PlotOption In options2
            SelectedPlotOptions.Add(option2)
        Next
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        ' The render override keys match plot option names, so "Plot Breach" pairs with the option
        ' added in GetStaticPlotOptions. The width override draws each polyline as a polygon sized
        ' from the "Weir Width" attribute. It reads the symbology through a lambda, so a later
        ' symbology change applies without registering the override again.
        SetRenderOverride("Plot Width",
                       New RenderPolylineAsPolygonModifier(Of InlineStructureLayer)(
                            Me,
                            New String() {"Weir Width"},
                            True,
                            Function() SharedData.LayerSymbology.StructuresWidth), FeatureLayer.RenderOverrideType.BeforeNormalRender)
        ' Breach markers are drawn after the normal render so they sit on top of the structure
        ' lines. The width polygon is drawn before it, underneath.
        SetRenderOverride("Plot Breach",
                       New RenderBreachesOnStructure(Of InlineStructureLayer)(
                            Me,
                            Function() SharedData.LayerSymbology.Errors), FeatureLayer.RenderOverrideType.AfterNormalRender)
    End Sub
#End Region

#Region "Base class overrides"
    ''' <summary>
    ''' Uses the parent's option list when a parent exists, then appends a "Plot Breach" option that
    ''' is off by default.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim optLIst As List(Of PlotOption)
        If _structLayer Is Nothing Then
            optLIst = MyBase.GetStaticPlotOptions()
        Else
            optLIst = _structLayer.GetStaticPlotOptions()
        End If

        optLIst.Add(New PlotOption("Plot Breach", "", False))
        Return optLIst
    End Function

    Public Overrides Function GetDefaultPlotOptions() As List(Of PlotOption)
        Dim optLIst As List(Of PlotOption)
        If _structLayer Is Nothing Then
            optLIst = MyBase.GetDefaultPlotOptions()
        Else
            optLIst = _structLayer.GetDefaultPlotOptions()
        End If

        optLIst.Add(New PlotOption("Plot Breach", "", False))
        Return optLIst
    End Function

    Public Overloads Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    End Sub

    Public Overloads Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    End Sub

    ''' <summary>
    ''' Menu items come in three layers: the base items first, then the parent structure layer's
    ''' items, then a plot entry inserted at the title index. With SimpleFeatureTypeName "Inline
    ''' Structure", the entry reads "  Plot Inline Structure Data" and opens a plot titled "Inline
    ''' Structure Profile".
    ''' </summary>
    Protected Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As System.Windows.Forms.ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        If Not _structLayer Is Nothing Then _structLayer.StructureLayerBaseRightClick(Me, fid, hitPt, cms)

        'Add "Plot Profile" option to structure shapefile
        Dim cmsProfileTitleIndex = GetCMSTitleIndex(fid, cms)
        Dim pfTitle = "  Plot " & SimpleFeatureTypeName.ToString() & " Data"
        cms.Items.Insert(cmsProfileTitleIndex, New System.Windows.Forms.ToolStripMenuItem(pfTitle, My.Resources.XS_StaElev_16,
                                                                     Sub(ob, ev) PlotStructureProfile(fid, SimpleFeatureTypeName & " Profile", GetCMSTitle(fid), Nothing)))
    End Sub

#Region "IHaveProfileProperties"
    ''' <summary>
    ''' Falls back to the base terrain profile only when there is no parent structure layer.
    ''' </summary>
    Public Overrides Sub PlotDefaultTerrainProfile(tr As TerrainLayer, fid As Integer, title As String, lineLabel As String)
        If _structLayer Is Nothing Then
            MyBase.PlotDefaultTerrainProfile(tr, fid, title, lineLabel)
        Else
            _structLayer.PlotDefaultTerrainProfile(tr, fid, title, lineLabel)
        End If
    End Sub
#End Region

    Public Sub PlotStructureProfile(fid As Integer, title As String, lineLabel As String,
                                    Optional result As RASResults = Nothing)

        ' These start as functions that return empty plottables, and elevMin starts at
        ' Double.MaxValue. If the outlet call below leaves them unchanged, the plot gets no
        ' elevation or lid/bank series.
        Dim elevComputer As Func(Of OxyPlottables) = Function() New OxyPlottables
        Dim lidBankComputers As Func(Of OxyPlottables) = Function() New OxyPlottables
        Dim elevationMap As RASResultsMap = Nothing
        Dim elevMin = Double.MaxValue

        ' With no results, elevationMap stays Nothing and the outlet call gets a one-item list
        ' holding Nothing. If results exist but hold no elevation map, a new elevation map is
        ' built from them.
        If result IsNot Nothing Then
            Dim maps = result.FindAllMaps()
            ' Takes the first elevation map among the result's maps and ignores any others.
            elevationMap = maps.Where(Function(resMap) resMap.MapType = MapTypes.Elevation).FirstOrDefault
            If elevationMap Is Nothing Then elevationMap = New RASResultsMap(result, MapTypes.Elevation)
        End If

        Dim dsComputer As Func(Of OxyPlottables) = Nothing
        ' The elevation map list always has exactly one entry, which is Nothing when no result was
        ' given.
        Me._structLayer.GetOutletOxyComputers(fid, StructureLayer.StructureType.Inline, elevComputer, lidBankComputers,
                                              {elevationMap}.ToList(), elevMin, dsComputer)

        Dim pfPayloadList As New List(Of LinePlotter.ProfileWithTerrainPayload)
        ' The elevation and lid/bank computers are merged into one computer that is shared by the
        ' user-defined weir payloads and the final plot call.
        Dim cxComputer = LinePlotter.CombineComputers(elevComputer, lidBankComputers)

        Me._structLayer.AddUserDefinedWeirToPayloadList(fid, elevMin, dsComputer, pfPayloadList, cxComputer, Nothing, Nothing)

        ' The upstream cross section is added last, drawn black at stroke thickness 3, after any
        ' weir payloads the parent added.
        Dim usxsPayload As New LinePlotter.ProfileWithTerrainPayload
        usxsPayload.GetProfileFunc = AddressOf GetUSXSProfile
        usxsPayload.SeriesName = "U/S Cross Section"
        usxsPayload.SeriesColor = OxyColors.Black
        usxsPayload.StrokeThickness = 3
        pfPayloadList.Add(usxsPayload)

        ' The plot title is the context-menu title with " Upstream" appended; for example, a title
        ' "Dam 1" becomes "Dam 1 Upstream".
        LinePlotter.PlotProfiles(Me, fid, pfPayloadList, GetCMSTitle(fid) & " Upstream", cxComputer)

    End Sub

    ''' <summary>
    ''' Finds the cross section just upstream of a structure. It builds the section name from the
    ''' structure's upstream river, reach and river station, looks that name up in the geometry's
    ''' cross sections, and returns that section's profile.
    ''' </summary>
    Private Function GetUSXSProfile(isID As Integer) As Profile
        Dim strRiver = Me._structLayer.GetUSRiverName(isID)
        Dim strReach = Me._structLayer.GetUSReachName(isID)
        Dim strRS = Me._structLayer.GetUSRiverStationName(isID)
        Dim usID As String = RASXS.FormNameUsingRRRS(strRiver, strReach, strRS, "")
        Dim us_iid = Me._structLayer.Geometry.XS.GetFeatureByName(usID)
        Dim usProfile As Profile = Me._structLayer.Geometry.XS.GetProfile(us_iid)
        If usProfile Is Nothing Then Return Nothing
        Return usProfile
    End Function

    Public Overrides Function GetUniqueColumnGroups() As List(Of DataColumnGroup)
        Return _structLayer.GetUniqueColumnGroups
    End Function

    ''' <summary>
    ''' Built on the first call and then reused. Later changes to the parent's column groups are not
    ''' reflected until a new layer instance is created.
    ''' </summary>
    Private _uniqueColumnGroups As List(Of DataColumnGroup)
    Public Overrides Function GetUniqueColumnGroupCopies() As List(Of DataColumnGroup)
        If _uniqueColumnGroups Is Nothing Then
            Dim structrureGroups = _structLayer.GetUniqueColumnGroupCopies()
            _uniqueColumnGroups = New List(Of DataColumnGroup)
            For Each grp In structrureGroups
                'override parent class's visibility property
                If grp.DisplayName = "River, Reach, River Station" OrElse
                    grp.DisplayName = "Geospatial Relevant" Then
                    grp.IsVisible = True
                Else
                    grp.IsVisible = False
                End If
                _uniqueColumnGroups.Add(grp)
            Next
        End If
        Return _uniqueColumnGroups
    End Function
    Public Overrides Function GetFeatureDisplayLabel(ByVal fid As Integer) As String
        Return _structLayer.GetFeatureDisplayLabel(fid)
    End Function

    ''' <summary>
    ''' The hover balloon shows the same text as the context-menu title.
    ''' </summary>
    Protected Overrides Function GetBalloonText(fid As Integer) As String
        Return GetCMSTitle(fid)
    End Function

    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        ' Increments the parent's editing counter. AfterStoppedEditing decrements it, so the
        ' counter returns to its prior value only if the two calls come in pairs.
        _structLayer.IsEditingDataSemaphore += 1
    End Sub
    Public Overrides Sub AfterStoppedEditing()
        MyBase.AfterStoppedEditing()
        _structLayer.IsEditingDataSemaphore -= 1
        ' Clears the selection after each edit session ends.
        Me.SelectedFeatures.ClearSelection()
    End Sub

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        ' The parent builds the editor, with this layer passed in as the layer being edited.
        Return _structLayer.GetDerivedFeatureEditor(Me)
    End Function

    Public Function GetWidth(fid As Integer) As Single Implements IProvideWidth.GetWidth
        ' DirectCast throws InvalidCastException if the parent does not implement IProvideWidth.
        ' The profile members below have the same requirement for IHasProfileProperties.
        Return DirectCast(Me._structLayer, IProvideWidth).GetWidth(fid)
    End Function

    Public Function GetProfile(xsid As Integer) As Profile Implements IHasProfileProperties.GetProfile
        Return DirectCast(Me._structLayer, IHasProfileProperties).GetProfile(xsid)
    End Function

    Public Sub SetProfile(xsid As Integer, pf As Profile) Implements IHasProfileProperties.SetProfile
        DirectCast(Me._structLayer, IHasProfileProperties).SetProfile(xsid, pf)
    End Sub

    Public Function GetProfileProperties(xsid As Integer) As IProfileInfo Implements IHasProfileProperties.GetProfileProperties
        Return DirectCast(Me._structLayer, IHasProfileProperties).GetProfileProperties(xsid)
    End Function

    Public Sub SetProfileProperties(xsid As Integer, pfInfo As IProfileInfo) Implements IHasProfileProperties.SetProfileProperties
        DirectCast(Me._structLayer, IHasProfileProperties).SetProfileProperties(xsid, pfInfo)
    End Sub

    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return Me._structLayer.GetFeatureName(fid)
    End Function

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        ' Renames are forwarded to the parent even though CanRename is False for this layer.
        Me._structLayer.SetFeatureName(fid, newName)
    End Sub

#End Region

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
    ''' The flag fields from here down are written only by the constructor and exposed through
    ''' read-only overrides.
    ''' </summary>
    Dim _ForwardEditRequestsToParent As Boolean
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Dim _CanMoveToAnotherLevel As Boolean
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return _CanMoveToAnotherLevel
        End Get
    End Property

    Dim _CanMoveWithinLevel As Boolean
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return _CanMoveWithinLevel
        End Get
    End Property

    Dim _CanRename As Boolean
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

    Dim _CanRemove As Boolean
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return _CanRemove
        End Get
    End Property

    Dim _UsesParentSourceFilename As Boolean
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return _UsesParentSourceFilename
        End Get
    End Property

    Dim _RefreshOnNodeSelection As Boolean
    Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean
        Get
            Return _RefreshOnNodeSelection
        End Get
    End Property

    Public Overrides ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            ' Keeps a row when its type attribute is empty or exactly "Inline", a case-sensitive
            ' match. A DBNull cell converts to an empty string and so passes; any other text
            ' excludes the row.
            Return Function(row As DataRow)
                       Dim xsType = row.Item(InlineStructureLayer.XMLTypeAttr).ToString()
                       Return xsType = "" OrElse xsType = "Inline"
                   End Function
        End Get
    End Property

End Class
