' Holds the blocked obstruction polygons of a RAS geometry as an obstruction-area layer stored
' under the "Geometry/Blocked Obstruction" HDF group. The layer is built either by the constructor
' or by reading a count-prefixed list of polygons from a binary stream. Edits go through
' BlockedObstructionEditor.
Imports System.IO
Imports Geospatial.IO
Imports H5Assist
Imports RasMapperLib.EditLayers

Public Class BlockedObstructionLayer
    Inherits ObstructionAreaLayer

    Private _HDFGroupName As String = "Geometry/Blocked Obstruction"
    Public Overrides ReadOnly Property HDFGroupName As String
        Get
            Return _HDFGroupName
        End Get
    End Property

    Private _SimpleFeaturetypeName As String
    Public Overrides Property SimpleFeatureTypeName() As String
        Get
            Return _SimpleFeaturetypeName
        End Get
        Set(value As String)
            _SimpleFeaturetypeName = value
        End Set
    End Property

    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent() As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Blocked Obstructions"
        End Get
    End Property


    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Blocked Obstructions", geometry)
        ' The feature type name is set after the base constructor has run.
        SimpleFeatureTypeName = "Blocked Obstruction"
    End Sub

    ''' <summary>
    ''' Reads an Int32 count and then that many polygons, in stream order; a count of zero gives an
    ''' empty table.
    ''' </summary>
    Public Shared Function Stream(ByVal br As BinaryReader, ByVal geom As RASGeometry) As BlockedObstructionLayer
        Dim layer = New BlockedObstructionLayer(geom)
        ' The feature table must exist before AddFeature is called in the loop.
        layer.InitializeEmptyFeatureTable()
        ' Table reloads and feature-changed events are suppressed so that adding each polygon does
        ' not trigger them.
        layer.SuppressTableReload(True)
        layer.SuppressFeatureChanged(True)
        Dim count = br.ReadInt32
        For i = 0 To count - 1
            '' read as polygon
            Dim blockobs = RasMapperLib.Polygon.Stream(br)
            layer.AddFeature(blockobs)
        Next
        ' Reloads and change events are enabled again only after every polygon has been added.
        layer.SuppressTableReload(False)
        layer.SuppressFeatureChanged(False)
        Return layer
    End Function

    ''' <summary>
    ''' Calls NeedToRecompute and returns True in every case.
    ''' </summary>
    Public Function EnsureBlockedObstructions() As Boolean
        NeedToRecompute()
        Return True
    End Function

    ''' <summary>
    ''' Get a feature editor for this layer.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetFeatureEditor() As FeatureEditor
        Return New BlockedObstructionEditor(Me)
    End Function


End Class
