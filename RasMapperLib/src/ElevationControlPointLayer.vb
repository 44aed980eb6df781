' Keeps a point layer of elevation control points, each with a Name and an Elevation attribute,
' stored either in a shapefile or under an HDF group of a file. Loading and saving pick the format
' from the file extension, and in HDF they keep the attribute table beside the point geometry
' under the same group. Owners supply two delegates: one reads a value at a point, and the other
' maps a point's FID to snapped points on perimeters, which highlighting and selection drawing
' pass out through NotifyPlotCross. Editors created here are tracked so their cross-drawing
' requests are re-raised as NotifyPlotCrossInEditor until editing stops.
Imports System.ComponentModel
Imports H5Assist
Imports System.IO
Imports RasMapperLib.EditLayers

Public Class ElevationControlPointLayer : Inherits PointFeatureLayer

    Public Const sElevation As String = "Elevation"

    ''' <summary>
    ''' The declared defaults describe a child stored inside its parent's file; the first two
    ''' constructors overwrite the rename, filename and forwarding flags for a standalone layer.
    ''' </summary>
    Overrides ReadOnly Property CanMoveToAnotherLevel() As Boolean = False
    Overrides ReadOnly Property CanMoveWithinLevel() As Boolean = False
    Overrides ReadOnly Property CanRename As Boolean = False
    Overrides ReadOnly Property CanRemove As Boolean = True
    Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Friend Property AllowZAndM As Boolean = False

    ''' <summary>
    ''' Editors handed out by GetFeatureEditor, kept so StopEditing can detach their
    ''' PlotCrossNearPoint handlers.
    ''' </summary>
    Dim _activeEditors As New List(Of ControlPointFeatureEditor)

    Public GetValueAtPoint As Func(Of PointM, Boolean, Single) 'Optional parameter of this function may control whether to spatially interpolate or not. Not implemented on ElevationControlPointLayer!
    Public GetElevationChangingPointOnAllPerimeters As Func(Of Integer, Dictionary(Of Integer, PointM)) '=> when dragging, if the point is ultimately snapped to layer(s), the snapped points on all layers are returned in the dictionary

    ''' <summary>
    ''' Group path inside the HDF file that holds this layer's Points and Attributes; among these
    ''' constructors only the third sets it.
    ''' </summary>
    Public Overridable ReadOnly Property HDFGroup As String

    Public Sub New()
        MyBase.New("Elevation Point Layer")
        _UsesParentSourceFilename = False
        _ForwardEditRequestsToParent = False
        _CanRename = True
    End Sub

    Public Sub New(layerName As String, fn As String)
        MyBase.New(layerName, fn)
        _UsesParentSourceFilename = False
        _ForwardEditRequestsToParent = False
        _CanRename = True
    End Sub

    ''' <summary>
    ''' The useParentSourceFileName flag drives three settings together: a shared filename and
    ''' forwarded edits when True, and renaming only when False.
    ''' </summary>
    Public Sub New(layerName As String, hdfPath As String, useParentSourceFileName As Boolean, getValueAtPoint As Func(Of PointM, Boolean, Single), getElevationChangingPointOnAllPerimeters As Func(Of Integer, Dictionary(Of Integer, PointM)), Optional canBeRemoved As Boolean = True)
        MyBase.New(layerName)
        _HDFGroup = hdfPath
        _UsesParentSourceFilename = useParentSourceFileName
        _ForwardEditRequestsToParent = useParentSourceFileName
        _CanRename = Not useParentSourceFileName
        _CanRemove = canBeRemoved
        Me.GetValueAtPoint = getValueAtPoint
        Me.GetElevationChangingPointOnAllPerimeters = getElevationChangingPointOnAllPerimeters
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sElevation, sElevation, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' A missing file is ignored, leaving whatever features were already loaded; a read error
        ' is passed on to the caller.
        If Not String.IsNullOrEmpty(SourceFilename) AndAlso SourceFileExists Then
            ' Any extension other than .shp is read as HDF.
            If Path.GetExtension(SourceFilename).ToLowerInvariant = ".shp" Then
                ShapefileStorage.LoadFeatureTable(Me.SourceFilename, Me)
            Else
                Using reader As New H5Reader(SourceFilename)
                    If reader.ExistsAsGroup(HDFGroup) Then
                        HDF5Storage.ReadPointFeatures(Me, reader, HDFGroup & "/Points")

                        Dim dsetPath = HDFGroup & "/Attributes"
                        ' Points have already been read here, so a group without an Attributes
                        ' dataset loads geometry but no Name or Elevation values.
                        If Not reader.ExistsAsDataset(dsetPath) Then Return

                        ReadManagedColumns(reader, dsetPath)
                    End If
                End Using
            End If
        End If
    End Sub


    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If Not IsFeatureTableLoaded() Then Return False
        If String.IsNullOrEmpty(SourceFilename) Then Return False
        ' An empty layer with no file yet succeeds without creating one.
        If FeatureCount = 0 AndAlso Not SourceFileExists Then
            Return True
        Else
            Dim ext As String = IO.Path.GetExtension(SourceFilename).ToLowerInvariant
            ' Reloading of the feature table is held off while the file is written.
            Using New FeatureTableReloadSuppressor(Me)
                If ext = ".shp" Then
                    Return ShapefileStorage.WriteShapefile(Me, SourceFilename)
                ElseIf ext = ".h5" OrElse ext = ".hdf" Then
                    Using writer As New H5Writer(SourceFilename)
                        ' Saving zero features over an existing HDF file removes the layer's whole
                        ' group instead of writing empty datasets.
                        If FeatureCount = 0 Then
                            writer.Delete(HDFGroup) 'Deletes everything under this group path
                            Return True
                        End If
                        Dim attrTablePath = HDFGroup & "/Attributes"
                        WriteManagedColumns(writer, attrTablePath)
                        HDF5Storage.WritePointFeatures(Me, writer, HDFGroup & "/Points")
                    End Using
                End If
            End Using

            ' Reached after an HDF write and also for any extension other than .shp, .h5 or .hdf,
            ' where nothing is written.
            Return True
        End If
    End Function

    ''' <summary>
    ''' Hashes all X,Y pairs, interleaved so point i sits at 2i and 2i+1, then all elevations; an
    ''' empty layer returns the single byte 0 without hashing.
    ''' </summary>
    Public Function GetDataHash() As Byte()
        Dim ptCount = FeatureCount()
        If ptCount = 0 Then Return {0}
        Dim hash As New Utility.Hash
        Dim vertices(ptCount * 2 - 1) As Double
        Dim z(ptCount - 1) As Single
        For i = 0 To ptCount - 1
            Dim pt = Point(i)
            vertices(i * 2) = pt.X
            vertices(i * 2 + 1) = pt.Y
            ' GetElevation may copy a point's Z into the Elevation column, so hashing can change
            ' the table.
            z(i) = Me.GetElevation(i)
        Next
        hash.Add(vertices)
        hash.Add(z)
        Return hash.HashBytes()
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, g As IGraphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        ' Extra crosses are drawn only when the base class found a feature to highlight.
        If Not MyBase.HighlightPaint(plot, g, row, col, point, nearDistance, balloonText) Then Return False
        If GetElevationChangingPointOnAllPerimeters IsNot Nothing Then
            Dim dic = GetElevationChangingPointOnAllPerimeters(Me._hightlightFeatureRow)
            RaiseEvent NotifyPlotCross(plot, g, dic, DefaultSettings.Symbologies.ElevationControlPointsCross)
        End If

        Return True
    End Function

    Public Overrides Sub PlotSelectedFeatures(plot As Plot, g As Graphics)
        MyBase.PlotSelectedFeatures(plot, g)
        ' Each selected feature asks the perimeter delegate for its snapped points and raises one
        ' NotifyPlotCross with the selected variant of the cross symbology.
        For Each sf In SelectedFeatures
            If GetElevationChangingPointOnAllPerimeters IsNot Nothing Then
                Dim dic = GetElevationChangingPointOnAllPerimeters(sf.FID)
                Dim sym = DefaultSettings.Symbologies.ElevationControlPointsCross.GetSelectedSymbology
                RaiseEvent NotifyPlotCross(plot, Geospatial.Rendering.IGraphics.ConvertGraphics(g), dic, sym)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Once set by EnsureQuadtree it stays set, so every later query goes through the spatial
    ''' index.
    ''' </summary>
    Private _useQueryIndex As Boolean
    ''' <summary>
    ''' Builds the spatial index of the control points (over their extent, ext) that
    ''' SpatialQueryFIDs(extent) uses from then on; it is rebuilt after any change to the points.
    ''' </summary>
    Public Sub EnsureQuadtree(ext As Extent)
        _useQueryIndex = True
        EnsureSpatialIndex()
    End Sub

    Public Overrides Function SpatialQueryFIDs(ext As Extent) As List(Of Integer)
        If Not _useQueryIndex Then Return MyBase.SpatialQueryFIDs(ext)
        ' The index yields candidate FIDs, and each is kept only if its feature's own
        ' SpatialSelect accepts the extent.
        Return EnsureSpatialIndex().GetElements(ext).Where(Function(fid) Feature(fid).SpatialSelect(ext)).ToList
    End Function

    Public Event NotifyPlotCross(plot As Plot, g As IGraphics, points As Dictionary(Of Integer, PointM), sym As Symbology)

    ''' <summary>
    ''' Falls back to the point's Z when the Elevation cell is empty (NaN) and stores it: an empty
    ''' cell with Z = 12.5 writes 12.5 and returns 12.5; if both are NaN, NaN is returned.
    ''' </summary>
    Public Function GetElevation(fid As Integer) As Single
        Dim val = FeatureTable.GetSingle(fid, sElevation, Single.NaN)
        If Single.IsNaN(val) AndAlso Not Single.IsNaN(CSng(Point(fid).Z)) Then
            SetElevation(fid, CSng(Point(fid).Z))
            Return FeatureTable.GetSingle(fid, sElevation, Single.NaN)
        Else
            Return val
        End If
    End Function
    Public Sub SetElevation(fid As Integer, value As Single)
        FeatureRow(fid).Item(sElevation) = value
    End Sub

    Public Event NotifyPlotCrossInEditor(raster As RasterM, g As IGraphics, pt As PointM)

    ''' <summary>
    ''' Each editor is subscribed and recorded, so its cross requests surface as
    ''' NotifyPlotCrossInEditor on this layer.
    ''' </summary>
    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Dim ed As New ControlPointFeatureEditor(Me)
        AddHandler ed.PlotCrossNearPoint, AddressOf PlotCrossNearPointHandler
        _activeEditors.Add(ed)
        Return ed
    End Function

    Public Overrides Sub StopEditing(save As Boolean)
        MyBase.StopEditing(save)
        ' Handlers are removed after the base stop, and the list is cleared so the same editors
        ' are not detached twice.
        For Each ed In _activeEditors
            RemoveHandler ed.PlotCrossNearPoint, AddressOf PlotCrossNearPointHandler
        Next
        _activeEditors.Clear()
    End Sub

    Public Sub PlotCrossNearPointHandler(raster As RasterM, g As IGraphics, pt As PointM)
        RaiseEvent NotifyPlotCrossInEditor(raster, g, pt)
    End Sub
End Class
