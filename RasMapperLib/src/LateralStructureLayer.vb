' Presents the lateral structures held by a parent StructureLayer as their own polyline layer,
' showing only rows typed "Lateral" or untyped. Most data, naming, width, profile and editor
' requests are forwarded to that parent, so the parent is the single store of structure data. The
' layer adds a "Plot Breach" option and a context-menu entry that builds a weir profile plot
' through the parent's plotting helpers. Starting and stopping an edit session raises and lowers a
' counter on the parent, so the two calls must come in pairs.
Option Strict On
Option Explicit On

Imports H5Assist
Imports OxyPlot
Imports ZeroFormatter
Imports System.Linq
Imports System.Windows.Forms
Imports RasMapperLib.EditLayers
Imports RasMapperLib.ExtensionMethods
Imports RasMapperLib.Structures

''' <summary>
''' A layer containing representations of each lateral structure.
''' </summary>
Public Class LateralStructureLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IVirtualFeatureLayer, IProvideWidth, IHasProfileProperties

    ''' <summary>
    ''' Passed to the base constructor as the layer's name.
    ''' </summary>
    Public Const sLateral = "Lateral Structures"
    ''' <summary>
    ''' Exposed to IGeometryLayer.HDFGroupName through the private HDF5LayerName property.
    ''' </summary>
    Public Const HDFGroupName = "Geometry/Structures"

    ''' <summary>
    ''' Set once in the constructor; many members below use it without a null check, so those
    ''' members need a non-null parent.
    ''' </summary>
    Private _structLayer As StructureLayer

    ''' <summary>
    ''' Cache for GetUniqueColumnGroupCopies, built on the first call; nothing shown here clears it,
    ''' so later changes to the parent's groups are not picked up.
    ''' </summary>
    Private _uniqueColumnGroups As List(Of DataColumnGroup)

    Public Overrides Property SimpleFeatureTypeName As String = "Lateral Structure"
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean = False
    Public Overrides ReadOnly Property CanRename As Boolean = False
    Public Overrides ReadOnly Property CanRemove As Boolean = False
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean = True

    Public Overrides ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            ' A row with an empty type attribute is accepted as well, so untyped structures show
            ' up here; otherwise the match to "Lateral" is exact and case-sensitive under the
            ' default binary comparison.
            Return Function(row As DataRow) As Boolean
                       If String.IsNullOrEmpty(row(XMLTypeAttr).ToString()) Then
                           Return True
                       End If
                       Return row(XMLTypeAttr).ToString() = "Lateral"
                   End Function
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            ' The null-conditional yields Nothing instead of throwing when there is no parent
            ' layer.
            Return _structLayer?.Geometry
        End Get
    End Property

    Public ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _structLayer
        End Get
    End Property

    Private ReadOnly Property HDF5LayerName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public ReadOnly Property CountAttributeName As String
        Get
            Return "Lateral Structure Count"
        End Get
    End Property

    Public Sub New(structLayer As StructureLayer)

        MyBase.New(sLateral)

        ' Must be assigned before the plot options below are built, because GetStaticPlotOptions
        ' and GetDefaultPlotOptions ask the parent when it is present.
        _structLayer = structLayer

        ' add available plot options from the structures layer
        AvailablePlotOptions = New PlotOptionCollection

        Dim plotOptions = GetStaticPlotOptions()
        If Not plotOptions Is Nothing Then
            For Each plotOption In plotOptions
                AvailablePlotOptions.Add(plotOption)
            Next
        End If

        ' Unlike the static options, this result is not null-checked.
        Dim defaultPlotOptions = GetDefaultPlotOptions()
        For Each plotOption In defaultPlotOptions
            SelectedPlotOptions.Add(plotOption)
        Next

    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()

        MyBase.LoadDefaultAttributeColumns()

        ' Draws each polyline as a polygon sized from the "Weir Width" attribute before the normal
        ' render, so the line is drawn over the widened shape.
        SetRenderOverride("Plot Width", New RenderPolylineAsPolygonModifier(Of LateralStructureLayer)(Me, {"Weir Width"}, True, Function() SharedData.LayerSymbology.StructuresWidth), RenderOverrideType.BeforeNormalRender)
        ' Added after the normal render so breach markers are drawn on top of the structure line.
        SetRenderOverride("Plot Breach", New RenderBreachesOnStructure(Of LateralStructureLayer)(Me, Function() SharedData.LayerSymbology.Errors), RenderOverrideType.AfterNormalRender)

    End Sub

    ''' <summary>
    ''' Starts from the parent's static options when a parent exists, else from the base class, then
    ''' adds the breach option the render override above is keyed to.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim plotOptions As List(Of PlotOption)

        If _structLayer Is Nothing Then
            plotOptions = MyBase.GetStaticPlotOptions()
        Else
            plotOptions = _structLayer.GetStaticPlotOptions()
        End If

        plotOptions.Add(New PlotOption("Plot Breach", "", False))

        Return plotOptions
    End Function

    ''' <summary>
    ''' Same source choice as GetStaticPlotOptions, so the defaults also carry the breach option.
    ''' </summary>
    Public Overrides Function GetDefaultPlotOptions() As List(Of PlotOption)
        Dim plotOptions As List(Of PlotOption)

        If _structLayer Is Nothing Then
            plotOptions = MyBase.GetDefaultPlotOptions()
        Else
            plotOptions = _structLayer.GetDefaultPlotOptions()
        End If

        plotOptions.Add(New PlotOption("Plot Breach", "", False))

        Return plotOptions
    End Function

    Protected Overrides Sub OnFeatureRightClicked(fid As Integer,
                                                  hitPt As PointM,
                                                  cms As ContextMenuStrip)

        ' Order matters: the base menu is built first, then the parent adds its structure items,
        ' and only then is the plot item placed relative to the title.
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        If _structLayer IsNot Nothing Then
            _structLayer.StructureLayerBaseRightClick(Me, fid, hitPt, cms)
        End If

        ' Add plot option to the context menu
        Dim cmsTitleIndex = GetCMSTitleIndex(fid, cms)
        ' Gives e.g. "  Plot Lateral Structure Data"; the leading spaces indent it under the title
        ' entry.
        Dim cmsText = "  Plot " & SimpleFeatureTypeName.ToString & " Data"
        ' Inserting at the title index moves the item already at that index, and all later ones,
        ' down by one.
        cms.Items.Insert(cmsTitleIndex,
                         New ToolStripMenuItem(cmsText, My.Resources.XS_StaElev_16,
                                               Sub(ob, ev)
                                                   ' The lambda captures fid, so the click plots the
                                                   ' feature that was right-clicked.
                                                   PlotStructureProfile(fid, SimpleFeatureTypeName & " Profile", GetCMSTitle(fid))
                                               End Sub))

    End Sub

    Public Overrides Sub PlotDefaultTerrainProfile(tr As TerrainLayer, fid As Integer, title As String, lineLabel As String)
        If _structLayer Is Nothing Then
            MyBase.PlotDefaultTerrainProfile(tr, fid, title, lineLabel)
        Else
            _structLayer.PlotDefaultTerrainProfile(tr, fid, title, lineLabel)
        End If
    End Sub

    Public Sub PlotStructureProfile(fid As Integer, title As String, lineLabel As String, Optional result As RASResults = Nothing)

        'Setup oxyPlottable computers
        Dim upStreamComp = New Func(Of OxyPlottables)(Function() New OxyPlottables)
        ' Both computers start as factories for empty plottables and are handed to the parent,
        ' which fills in the outlet data for this feature.
        Dim dnStreamComp = New Func(Of OxyPlottables)(Function() New OxyPlottables)

        Dim elevationMap As RASResultsMap = Nothing
        ' Starts at Double.MaxValue so any weir elevation found by the parent is smaller; the
        ' value is then passed on to AddUserDefinedWeirToPayloadList.
        Dim minWeirElev As Double = Double.MaxValue
        If Not result Is Nothing Then
            ' Reuses the first elevation map the results already hold and makes a new one only
            ' when none exists; without results the map list passed below holds one Nothing entry.
            elevationMap = result.FindAllMaps().FirstOrDefault(Function(resMap) resMap.MapType = RasMapperLib.Mapping.MapTypes.Elevation)
            If elevationMap Is Nothing Then
                elevationMap = New RASResultsMap(result, RasMapperLib.Mapping.MapTypes.Elevation)
            End If
        End If

        Dim combineStructureComputers As Func(Of OxyPlottables) = Nothing

        ' Requires a non-null parent; minWeirElev and combineStructureComputers are read again
        ' after this call.
        _structLayer.GetOutletOxyComputers(fid,
                                           StructureLayer.StructureType.Lateral,
                                           upStreamComp, dnStreamComp,
                                           {elevationMap}.ToList,
                                           minWeirElev, combineStructureComputers)

        'Get profiles
        Dim profiles As New List(Of RasMapperLib.Oxy.LinePlotter.ProfileWithTerrainPayload)

        ' Merges upstream and downstream outputs into one computer, used both for the weir payload
        ' and for the final plot.
        Dim combineComputers = RasMapperLib.Oxy.LinePlotter.CombineComputers({upStreamComp, dnStreamComp})

        ' Fills the profiles list that is plotted next.
        _structLayer.AddUserDefinedWeirToPayloadList(fid,
                                                     minWeirElev,
                                                     combineStructureComputers,
                                                     profiles, combineComputers,
                                                     Nothing,
                                                     Nothing)

        ' The plot title is the feature's menu title followed by " Weir Profile".
        RasMapperLib.Oxy.LinePlotter.PlotProfilesWithTerrain(Me, fid, profiles, GetCMSTitle(fid) & " Weir Profile", combineComputers)

    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

    End Sub

    'The GetUniqueColumnGroups generates a lot of overhead.  Both the StructureLayer and the LateralStructureLayer seem to need this overhead simultanouusly, so only generate it once.
    Public Overrides Function GetUniqueColumnGroups() As List(Of DataColumnGroup)

        Return _structLayer.GetUniqueColumnGroups()

    End Function

    ''' <summary>
    ''' Builds copies from the parent once and then returns the same cached list, so visibility set
    ''' here is kept across calls.
    ''' </summary>
    Public Overrides Function GetUniqueColumnGroupCopies() As List(Of DataColumnGroup)
        If _uniqueColumnGroups Is Nothing Then

            Dim uniqueColumnGroups = _structLayer.GetUniqueColumnGroupCopies()

            _uniqueColumnGroups = New List(Of DataColumnGroup)
            For Each dcg In uniqueColumnGroups
                ' Only these five group names, matched exactly, are made visible; every other
                ' group is hidden in this layer's view.
                If dcg.DisplayName = "River, Reach, River Station" _
                    OrElse dcg.DisplayName = "Geospatial Relevant" _
                    OrElse dcg.DisplayName = "Downstream Information" _
                    OrElse dcg.DisplayName = "LS Weir Information" _
                    OrElse dcg.DisplayName = "Mode" Then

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
        Return GetCMSTitle(fid)
    End Function

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        ' The parent builds the editor and is given this layer, so edits reach the parent's shared
        ' data.
        Return _structLayer.GetDerivedFeatureEditor(Me)
    End Function

    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        ' Counts concurrent edit sessions on the parent; must be matched by the decrement in
        ' AfterStoppedEditing or the count stays above zero.
        _structLayer.IsEditingDataSemaphore += 1
    End Sub

    Public Overrides Sub AfterStoppedEditing()
        MyBase.AfterStoppedEditing()
        _structLayer.IsEditingDataSemaphore -= 1
        ' Selection is cleared after every edit session ends.
        SelectedFeatures.ClearSelection()
    End Sub

#Region "IProvideWidth Implementation"
    Public Function GetWidth(fid As Integer) As Single Implements IProvideWidth.GetWidth
        ' The cast throws InvalidCastException if the parent does not implement IProvideWidth.
        Return CType(_structLayer, IProvideWidth).GetWidth(fid)
    End Function
#End Region

#Region "IHasProfileProperties Implementation"

    ''' <summary>
    ''' The id is passed to the parent unchanged, so it must be one the parent recognises.
    ''' </summary>
    Function GetProfile(xsid As Integer) As Profile Implements IHasProfileProperties.GetProfile
        Return CType(_structLayer, IHasProfileProperties).GetProfile(xsid)
    End Function

    Sub SetProfile(xsid As Integer, pf As Profile) Implements IHasProfileProperties.SetProfile
        CType(_structLayer, IHasProfileProperties).SetProfile(xsid, pf)
    End Sub

    Function GetProfileProperties(xsid As Integer) As IProfileInfo Implements IHasProfileProperties.GetProfileProperties
        Return CType(_structLayer, IHasProfileProperties).GetProfileProperties(xsid)
    End Function

    Sub SetProfileProperties(xsid As Integer, pfInfo As IProfileInfo) Implements IHasProfileProperties.SetProfileProperties
        CType(_structLayer, IHasProfileProperties).SetProfileProperties(xsid, pfInfo)
    End Sub
#End Region

#Region "IVirtualFeatureLayer Children"

    ''' <summary>
    ''' Names are read from and written to the parent, so a rename made here also shows in the
    ''' structure layer.
    ''' </summary>
    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return _structLayer.GetFeatureName(fid)
    End Function

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        _structLayer.SetFeatureName(fid, newName)
    End Sub

#End Region

End Class
