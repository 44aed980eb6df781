' Draws, for each cross section of a referenced cross-section layer, a shaded offset polygon over
' every obstruction's station range. It is a read-only virtual layer, and its source and geometry
' are taken from that cross-section layer. Its HDF load and save methods and its right-click menu
' have empty bodies.
Imports System.Windows.Forms
Imports Geospatial.IO

Public Class BlockedObstructionIndicatorLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IVirtualFeatureLayer

    ''' <summary>
    ''' The cross-section layer that supplies the polylines and obstructions; Geometry and
    ''' SourceLayer both come from it.
    ''' </summary>
    Private _xs As RASXS
    Private _CanEdit As Boolean = False
    Private _UsesBrush As Boolean = True
    Private _ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Obstructed"
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            ' The null-conditional returns Nothing when no cross-section layer was given.
            Return Me._xs?.Geometry
        End Get
    End Property


    Public ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return Me._xs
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
        MyBase.New("Obstructed")
        _xs = xsLayer
    End Sub

    Friend Overrides Sub PlotFeatures(ByVal plot As Plot, ByVal g As IGraphics)
        ' Cross sections with no obstructions are skipped; each obstruction yields one polygon.
        For iFeat = 0 To _xs.FeatureCount - 1
            Dim obs = _xs.GetObstructions(iFeat)
            If obs Is Nothing Then Continue For
            For iobs = 0 To obs.Count - 1
                ' Left and right stations are distances along the cross-section polyline, and the
                ' subsection between the two points is the obstructed reach.
                Dim p1 = _xs.GetPolyline(iFeat).PointAtDistance(obs(iobs).LeftStation)
                Dim p2 = _xs.GetPolyline(iFeat).PointAtDistance(obs(iobs).RightStation)
                Dim subXs = _xs.GetPolyline(iFeat).PolylineSubsection(p1, p2)
                ' The polygon width is ten raster cells, capped at 250. For example, a cell size
                ' of 5 gives 50, while a cell size of 40 gives 400, which is cut to 250.
                Dim offset As Single = Math.Min(10 * plot.Raster.CellSize, 250)
                ' The side polylines returned by GetOffsetPolygon are not used; only the polygon
                ' is drawn.
                Dim sideTemp1 As PointMs = Nothing
                Dim sideTemp2 As PointMs = Nothing
                Dim offsetRectangle = subXs.GetOffsetPolygon(offset, sideTemp1, sideTemp2)
                offsetRectangle.PlotFeature(plot.Raster, g, Symbology, Nothing)
            Next
        Next
    End Sub

#Region " VirtualGeometryLayer "
    ''' <summary>
    ''' Empty, so nothing is read or written to HDF for this layer.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    End Sub

    Public Sub HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    End Sub
#End Region

    ''' <summary>
    ''' This override has an empty body and does not call the base method, so no items are added to
    ''' the menu.
    ''' </summary>
    Public Overrides Sub RightClickContextMenuStripItems(ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double, ByVal cms As ContextMenuStrip)
    End Sub

End Class
