''' <summary>
''' Polygon layer whose shapes are derived from other data. The hidden "Polygon Valid" column marks
''' which features must be recomputed on their next read.
''' </summary>
Public MustInherit Class DependentPolygonFeatureLayer
    Inherits PolygonFeatureLayer

    Private Const sPolygonValid = "Polygon Valid"

    Private _AllowEditing As Boolean = False
    Private _columnDependencies As List(Of String)
    Private _layerDependencies As List(Of FeatureLayer)

    Protected MustOverride Function RecomputePolygon(ByVal fid As Integer) As Polygon
    Protected MustOverride Function GetColumnDependecies() As List(Of String)
    Protected MustOverride Function GetLayerDependencies() As List(Of FeatureLayer)

    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property

    Public Sub New(lyrName As String, filename As String)
        MyBase.New(lyrName, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddAttributeColumn(sPolygonValid, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
    End Sub

    ''' <summary>
    ''' We are implmenting the lazy loading of polygons here, for paving column change listeners.
    ''' We could, however, copy this approach to other layers too...eventually
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    Public Overrides Function Feature(fId As Integer) As Feature
        ' Recomputation happens only when a feature is read, so invalidation itself stays cheap.
        If Not GetCachedPolygonValid(fId) Then
            Dim pgon = RecomputePolygon(fId)
            SetCachedPolygonValid(fId, True)
            SetFeature(fId, pgon)
        End If

        Return MyBase.Feature(fId)
    End Function

    Protected Overrides Sub OnFeatureTableLoaded()
        MyBase.OnFeatureTableLoaded()

        ' Dependencies are read once per table load. Later changes to what a subclass returns are
        ' not seen until the next load.
        _columnDependencies = GetColumnDependecies()
        _layerDependencies = GetLayerDependencies()

        ' Removing 'Nothing' list for error checking/bug catching
        If _columnDependencies Is Nothing Then _columnDependencies = New List(Of String)
        If _layerDependencies Is Nothing Then _layerDependencies = New List(Of FeatureLayer)

        AddHandler FeatureTable().ColumnChanged, AddressOf AttributeChanged

        ' A change anywhere in a dependency layer invalidates every feature of this layer, not
        ' just the affected ones.
        For Each lyr In _layerDependencies
            AddHandler lyr.FeatureChanged,
                       Sub(ob As Object, ev As FeatureChangedEventArgs)
                           Dim fids As List(Of Integer) = GetFIDsFromDependentFeatureChanged(CType(ob, FeatureLayer), ev)
                           If fids Is Nothing Then
                               InvalidateAllFeatures()
                           Else
                               For Each fid In fids
                                   SetCachedPolygonValid(fid, False)
                               Next
                           End If
                       End Sub
        Next
    End Sub

    ''' <summary>
    ''' The features to recompute after a change in a dependency layer. Nothing (the default) means all of them.
    ''' </summary>
    Protected Overridable Function GetFIDsFromDependentFeatureChanged(flyr As FeatureLayer, e As FeatureChangedEventArgs) As List(Of Integer)
        Return Nothing
    End Function

    Private Sub InvalidateAllFeatures()
        For i = 0 To FeatureCount() - 1
            SetCachedPolygonValid(i, False)
        Next
    End Sub

    ''' <summary>
    ''' Only the changed row is invalidated. The "Polygon Valid" column must not be listed as a
    ''' dependency, because setting it raises ColumnChanged again.
    ''' </summary>
    Private Sub AttributeChanged(ob As Object, ev As DataColumnChangeEventArgs)
        ' if any column from the dependency list changes, mark feature invalid
        For Each col In _columnDependencies
            If ev.Column.ColumnName = col Then
                ev.Row(sPolygonValid) = False
                ' we only need to mark the feature invalid once
                Exit For
            End If
        Next
    End Sub

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return Nothing
    End Function

#Region "Cached Fields Properties"

    Public Function GetCachedPolygonValid(fid As Integer) As Boolean
        Return FeatureTable().GetBoolean(fid, sPolygonValid)
    End Function
    Public Sub SetCachedPolygonValid(fID As Integer, isValid As Boolean)
        Me.FeatureRow(fID)(sPolygonValid) = isValid
    End Sub

#End Region

End Class
