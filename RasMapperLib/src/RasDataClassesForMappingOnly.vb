' Defines map layers that exist only for display and table views. Group layers hold geometry
' sublayers, and one group adds a table view for a linked regions layer. A virtual polyline layer
' draws ineffective flow blocks straight from a cross-section layer. A polygon layer of
' ineffective flow areas is built from a binary stream, and a point layer of meteorological
' stations is read from an HDF5 file. The geometry group and the indicator layer return an empty
' HDFGroupName and have empty load and save methods, so neither reads nor writes any table of its
' own.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports H5Assist

''' <summary>
''' A plain group layer with no geometry attached.
''' </summary>
Public Class UserDefinedMapGroupLayer
    Inherits GroupLayer

    Public Sub New(ByVal lyrName As String)
        ' Nothing goes to the base in place of a geometry.
        MyBase.New(Nothing, lyrName)
    End Sub
End Class

''' <summary>
''' A group tied to one RASGeometry. None of its backing fields is assigned after initialization, so
''' it can never be edited, removed or renamed on its own and always forwards edit requests to its
''' parent.
''' </summary>
Public Class GeometryGroupLayer
    Inherits GroupLayer
    Implements IGeometryLayer

    Private _CanEdit As Boolean = False
    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Private _CanRemove As Boolean = False
    Public Overrides ReadOnly Property CanRemove() As Boolean
        Get
            Return _CanRemove
        End Get
    End Property

    Private _CanRename As Boolean = False
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The geometry goes to the base and is also kept locally for the Geometry property.
    ''' </summary>
    Public Sub New(ByVal geometry As RASGeometry, ByVal lyrName As String)
        MyBase.New(geometry, lyrName)
        _Geometry = geometry
    End Sub

    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        ' Expanding a selected group when editing starts makes its child layers visible for the
        ' session.
        If Me.IsSelected Then Me.Expand()
    End Sub

    ''' <summary>
    ''' Left empty because the group itself has no feature table to read or write.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    End Sub

    Public Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    End Sub

End Class

''' <summary>
''' A geometry group that wraps a regions layer. Its data check, context menu and table view each
''' branch on whether that layer is an InterpretationOverrideLayer or a RasLandCoverRegions.
''' </summary>
Public Class InterpretationOverrideGroupLayer
    Inherits GeometryGroupLayer

    ''' <summary>
    ''' Any other polygon layer type gets only the base behaviour from this class.
    ''' </summary>
    Private _regionsLayer As PolygonFeatureLayer = Nothing
    Public Sub New(ByVal geometry As RASGeometry, ByVal lyrName As String, ByVal regionsLayer As PolygonFeatureLayer)
        MyBase.New(geometry, lyrName)
        _regionsLayer = regionsLayer
    End Sub

    ''' <summary>
    ''' The group reports data when its regions layer has its linked layer set: the classification
    ''' layer for overrides, or the geometry's n-value association layer for land cover. Any other
    ''' type defers to the base check.
    ''' </summary>
    Public Overrides Function LayerHasData(Optional ByVal hr As H5Assist.H5Reader = Nothing) As Boolean


        If TypeOf _regionsLayer Is InterpretationOverrideLayer Then

            Return CType(_regionsLayer, InterpretationOverrideLayer).ClassificationLayer IsNot Nothing
        End If
        If TypeOf _regionsLayer Is RasLandCoverRegions Then
            Return CType(_regionsLayer, RasLandCoverRegions).Geometry.NValueAssociation.Layer IsNot Nothing
        End If
        Return MyBase.LayerHasData(hr)
    End Function
    ''' <summary>
    ''' Base items are loaded first, so the new table entry can be positioned relative to them.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(ByVal sender As Object, ByVal e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        If TypeOf (_regionsLayer) Is InterpretationOverrideLayer Then


            Dim menuItemName As String = "View Parameter Values ..."
            Dim bm As Bitmap = My.Resources.Resources.Table
            ' In an edit session the wording and icon change to editing, and ViewTable likewise
            ' opens the table writable only while IsEditing is true.
            If Me.IsEditing Then
                menuItemName = "Edit Parameter Values ..."
                bm = My.Resources.Resources.Edit_table_16
            End If
            ' Insert places the item at index 1, directly after the first base item rather than at
            ' the end of the menu.
            Dim ts As ToolStripItem = ContextMenuStrip.Items.Add(menuItemName, bm, AddressOf ViewTable)
            ContextMenuStrip.Items.Insert(1, ts)
            ' The entry stays visible but is disabled when there is no classification layer,
            ' because the table would have no values to show.
            If CType(_regionsLayer, InterpretationOverrideLayer).ClassificationLayer Is Nothing Then
                ts.Enabled = False
            End If


        ElseIf TypeOf (_regionsLayer) Is RasLandCoverRegions Then

            Dim menuItemName As String = "View Manning's n Values ..."
            Dim bm As Bitmap = My.Resources.Resources.Table
            If Me.IsEditing Then
                menuItemName = "Edit Manning's n Values ..."
                bm = My.Resources.Resources.Edit_table_16
            End If
            Dim ts As ToolStripItem = ContextMenuStrip.Items.Add(menuItemName, bm, AddressOf ViewTable)
            ContextMenuStrip.Items.Insert(1, ts)
            ' As above, the entry is disabled when the geometry has no n-value layer linked.
            If CType(_regionsLayer, RasLandCoverRegions).Geometry.NValueAssociation.Layer Is Nothing Then
                ts.Enabled = False
            End If
        End If


    End Sub

    ''' <summary>
    ''' Opens the table editor that matches the regions layer type, read-only unless an edit session
    ''' is active.
    ''' </summary>
    Public Sub ViewTable(ByVal sender As Object, ByVal e As EventArgs)

        If TypeOf (_regionsLayer) Is RasLandCoverRegions Then

            EditLayers.RegionsOverridesEditor.EditRegionsInTable(CType(_regionsLayer, RasLandCoverRegions), -1, Not IsEditing)

        ElseIf TypeOf _regionsLayer Is InterpretationOverrideLayer Then


            ' The null-conditional passes Nothing as the classification when no classification
            ' layer is linked, since this method is public and can be called while the menu item
            ' is disabled.
            EditLayers.RegionsOverridesEditor.EditInterpretationOverrideInTable(CType(_regionsLayer, InterpretationOverrideLayer), CType(_regionsLayer, InterpretationOverrideLayer).ClassificationLayer?.Classification, -1,
                                                                          Not IsEditing)

        End If

    End Sub

End Class

''' <summary>
''' A virtual layer over a cross-section layer that holds no features of its own. It draws a hatched
''' band for each ineffective flow block, and SourceLayer exposes the cross-section layer it reads
''' from.
''' </summary>
Public Class IneffectiveFlowAreaIndicatorLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IVirtualFeatureLayer

    ''' <summary>
    ''' The cross-section layer that supplies both the polylines and the ineffective blocks.
    ''' </summary>
    Private _xs As RASXS

    Public Overrides ReadOnly Property CanEdit As Boolean = False
    Public Overrides ReadOnly Property UsesBrush As Boolean = True
    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property


    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Ineffective"
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            ' Returns Nothing when no cross-section layer is set.
            Return _xs?.Geometry
        End Get
    End Property

    Public ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property


    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _xs
        End Get
    End Property

    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return ""
        End Get
    End Property


    Public ReadOnly Property CountAttributeName As String
        Get
            Return ""
        End Get
    End Property

    Public Sub New(ByVal xsLayer As RASXS)
        ' The name given to the base matches DefaultLayerName.
        MyBase.New("Ineffective")
        _xs = xsLayer
    End Sub

    ''' <summary>
    ''' Draws a hatched band along each ineffective flow block
    ''' of every cross section
    ''' </summary>
    ''' <param name="plot"></param>
    ''' <param name="g"></param>
    ''' <remarks></remarks>
    Friend Overrides Sub PlotFeatures(ByVal plot As Plot, ByVal g As IGraphics)

        ' Walks every cross-section feature by index, and the same index is used for its blocks
        ' and its polyline.
        For i As Integer = 0 To _xs.FeatureCount() - 1

            Dim ineffectiveBlocks As List(Of RASXS.IneffectiveBlock) = _xs.GetIneffectives(i)
            ' A cross section whose block list is Nothing is skipped.
            If Not ineffectiveBlocks Is Nothing Then

                For j As Integer = 0 To ineffectiveBlocks.Count - 1
                    ' Block stations are treated as distances along the cross-section polyline, so
                    ' the subsection between the left and right points is the block's extent on
                    ' the map.
                    Dim ptLeft As PointOnPolyline = _xs.GetPolyline(i).
                        PointAtDistance(ineffectiveBlocks(j).LeftStation)
                    Dim ptRight As PointOnPolyline = _xs.GetPolyline(i).
                        PointAtDistance(ineffectiveBlocks(j).RightStation)
                    Dim subPLan As Polyline = _xs.GetPolyline(i).PolylineSubsection(ptLeft, ptRight)
                    ' Band width is ten cells, capped at 250. A cell size of 2 gives 20, while a
                    ' cell size of 50 gives 500, which the cap cuts to 250.
                    Dim offsetDistance As Single = Math.Min(CSng(10 * plot.Raster.CellSize), 250.0F)
                    Dim offsetPolygon As Polygon = subPLan.GetOffsetPolygon(offsetDistance)
                    ' A new pen is created and disposed for each block.
                    Using hatchPen As New Pen(Color.DarkGreen, 1)
                        offsetPolygon.PlotHatched(plot.Raster, g, hatchPen, HatchStyle.ForwardDiagonal, Color.DarkGreen, Nothing)
                    End Using
                Next

            End If

        Next


    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

    End Sub

    ''' <summary>
    ''' The empty override keeps the polyline layer's right-click items out of this layer's menu.
    ''' </summary>
    Public Overrides Sub RightClickContextMenuStripItems(ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double, ByVal cms As ContextMenuStrip)
        ' don't carry over from the polyline layer
    End Sub
End Class


''' <summary>
''' An obstruction area layer specialised for ineffective flow areas. It has its own HDF group and
''' type name, and edits go through IneffectiveFlowAreaEditor.
''' </summary>
Public Class IneffectiveFlowAreaLayer
    Inherits ObstructionAreaLayer

    Private _HDFGroupName As String = "Geometry/Ineffective Flow Areas"
    Public Overrides ReadOnly Property HDFGroupName As String
        Get
            Return _HDFGroupName
        End Get
    End Property

    Private _SimpleFeaturetypeName As String
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeaturetypeName
        End Get
        Set(value As String)
            _SimpleFeaturetypeName = value
        End Set
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Ineffective Flow Areas", geometry)
        SimpleFeatureTypeName = "Ineffective Flow Area"
        ' The field has no initializer, so it stays False until this line sets it, which happens
        ' after the base constructor has run.
        _ForwardEditRequestsToParent = True
    End Sub

    Private _ForwardEditRequestsToParent As Boolean
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Ineffective Flow Areas"
        End Get
    End Property

    ''' <summary>
    ''' Read the model-data from a RAS Plan output block
    ''' </summary>
    ''' <param name="br"></param>
    ''' <param name="geom"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Stream(ByVal br As IO.BinaryReader, ByVal geom As RASGeometry) As IneffectiveFlowAreaLayer
        ' Expected layout is an Int32 polygon count followed by that many polygons. A count of
        ' zero yields an empty layer with an initialized table.
        Dim lyr As New IneffectiveFlowAreaLayer(geom)
        lyr.InitializeEmptyFeatureTable()
        ' Table reloads and feature-changed notifications are suppressed while features are added
        ' in bulk. They are turned back on before the layer is returned.
        lyr.SuppressTableReload(True)
        lyr.SuppressFeatureChanged(True)

        ' The count is read once, because a For loop evaluates its upper bound only at the start.
        For i As Integer = 0 To br.ReadInt32() - 1
            ' read the polygon
            Dim poly As Polygon = RasMapperLib.Polygon.Stream(br)
            lyr.AddFeature(poly)
        Next

        lyr.SuppressTableReload(False)
        lyr.SuppressFeatureChanged(False)
        Return lyr
    End Function

    ''' <summary>
    ''' Ensure that the ineffective flow area layer is up-to-date based
    ''' on structures and xs's in the geometry model.  A recompute is
    ''' always requested.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EnsureIneffectiveFlowAreas() As Boolean

        ' Only flags the layer for recompute and does no check of its own, so the result is always
        ' True.
        Me.NeedToRecompute()

        Return True
    End Function

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.IneffectiveFlowAreaEditor(Me)
    End Function
End Class


''' <summary>
''' Point layer of meteorological stations read from HDF5. Each point's position comes from the
''' stored native X and Y columns, and station names are used to build dataset paths.
''' </summary>
Public Class MeteorologicalStationLayer
    Inherits PointFeatureLayer
    ''' <summary>
    ''' Group whose raster parameters become DefaultMetRasterization.
    ''' </summary>
    Private Const HDFGroupName As String = "Event Conditions/Meteorology"
    Private Const sStationName As String = "Station Name"
    Private Const sGageHeight As String = "Gage Height"
    Private Const sLatitude As String = "Latitude"
    Private Const sLongitude As String = "Longitude"

    ''' <summary>
    ''' Native coordinate columns. Feature points are rebuilt from these after loading.
    ''' </summary>
    Private Const sXValue As String = "X (Native)"
    Private Const sYValue As String = "Y (Native)"

    Private _defaultMetRasterization As RasterM
    Public ReadOnly Property DefaultMetRasterization As RasterM
        Get
            ' The field is only assigned inside LoadFeatureTable, so the feature table is touched
            ' before it is returned.
            EnsureDataLoaded()
            Return _defaultMetRasterization
        End Get
    End Property

    ''' <summary>
    ''' Attempts to parse a Meteorologoical station layer from an H5 Reader
    ''' </summary>
    ''' <param name="hr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TryParseMetLayer(hr As H5Assist.H5Reader) As MeteorologicalStationLayer


        Dim layerName As String = "Event Conditions/Meteorology/Meteorology Stations"

        ' Only checks that the stations dataset exists. Stations are read later from the file
        ' name, not from this reader.
        If Not hr.ExistsAsDataset(layerName) Then Return Nothing

        Dim metLayer As New MeteorologicalStationLayer(hr.Filename)

        Return metLayer

    End Function


    Public Sub New()
        MyBase.New()

    End Sub
    Public Sub New(ByVal sourceFilename As String)
        MyBase.New("Meteorological Stations", sourceFilename)
    End Sub

    ''' <summary>
    ''' Each constant is both the column key and its caption, except the native X and Y columns,
    ''' which are shown as plain X and Y.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()


        AddManagedAttributeColumn(sStationName, sStationName, GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sGageHeight, sGageHeight, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sLatitude, sLatitude, GetType(Double), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sLongitude, sLongitude, GetType(Double), Nothing, DataColumnViewState.FreeRange, False)

        AddManagedAttributeColumn(sXValue, "X", GetType(Double), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sYValue, "Y", GetType(Double), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    ''' <summary>
    ''' Load the meteorological station information from an H5 File
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub LoadFeatureTable()
        ' With a missing file or stations dataset the layer stays empty and the default
        ' rasterization is never read. Raster parameters are read from the meteorology group
        ' before any stations, and their success is not checked.
        If Not SourceFileExists Then Exit Sub

        Using hr As New H5Assist.H5Reader(SourceFilename)
            Dim layerName As String = "Event Conditions/Meteorology/Meteorology Stations"
            If Not hr.ExistsAsDataset(layerName) Then Exit Sub

            ' read the raster parameters from the root met group 

            HDF5Storage.TryReadRaster(hr, HDFGroupName, _defaultMetRasterization, "Raster Parameter")

            ' The first dimension of the stations dataset is taken as the station count.
            Dim recordCount As Integer = CInt(hr.GetDatasetDimensions(layerName)(0))

            For i As Integer = 0 To recordCount - 1
                ' Placeholder points create one row per station so that ReadManagedColumns has
                ' rows to fill. Each placeholder is replaced below.
                AddFeature(New Point(0, 0))
            Next

            ReadManagedColumns(hr, layerName)


            ' update the points based on the updated read Managed columns
            For i As Integer = 0 To recordCount - 1
                ' Each point is replaced with one built from its native X and Y columns.
                SetFeature(i, GetPointFromColumns(i))
            Next

        End Using

    End Sub

    ''' <summary>
    ''' Called only for the side effect of touching the feature table.
    ''' </summary>
    Private Sub EnsureDataLoaded()
        FeatureTable()
    End Sub

    ''' <summary>
    ''' Builds one dataset path per station, in feature order, by appending the station name to the
    ''' folder for the given met type. With folder W and stations A and B the result is W/A and W/B,
    ''' and duplicate names give duplicate paths.
    ''' </summary>
    Public Function GetMetDatasetNames(ByVal metTypeName As String) As List(Of String)
        Dim result As New List(Of String)
        Dim datasetFolder As String = RASEventConditions.GetMetFolderName(metTypeName) & "/"

        For idx As Integer = 0 To FeatureCount() - 1
            Dim stationName As String = GetStationName(idx)
            result.Add(datasetFolder & stationName)
        Next
        Return result
    End Function

    Public Function GetWindVelocityXDatasetNames() As List(Of String)
        Return GetMetDatasetNames("Wind Velocity X")
    End Function

    Public Function GetWindVelocityYDatasetNames() As List(Of String)
        Return GetMetDatasetNames("Wind Velocity Y")
    End Function

    Public Function GetWindSpeedDatasetNames() As List(Of String)
        Return GetMetDatasetNames("Wind Speed")
    End Function

    Public Function GetWindDirectionDatasetNames() As List(Of String)
        Return GetMetDatasetNames("Wind Direction")
    End Function


    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return GetStationName(fid)
    End Function
    Public Function GetStationName(ByVal fid As Integer) As String
        ' Returns an empty string when the station has no name.
        Return FeatureTable().GetString(fid, sStationName, "")
    End Function

    Private Function GetPointFromColumns(fid As Integer) As Point
        ' A missing coordinate becomes NaN instead of zero, so a station without coordinates is
        ' not placed at the origin.
        Dim x As Double = FeatureTable().GetDouble(fid, sXValue, Double.NaN)
        Dim y As Double = FeatureTable().GetDouble(fid, sYValue, Double.NaN)
        Return New Point(x, y)

    End Function


End Class
