''' <summary>
''' Exposes a feature layer whose features each hold a set of points, with a grayed-out point-count
''' column and the Points plot options. Per-feature access goes through Points(fid), which
''' substitutes NullPoints() for features of another type. Two spatial indexes are built lazily and
''' cached: EnsureMultipointSpatialIndex and EnsureQuadtree. Both map a location to a (feature,
''' point) index pair. Clearing the feature table or changing any feature drops both caches, so the
''' next call rebuilds them from the current features.
''' </summary>
Public Class MultiPointFeatureLayer
    Inherits FeatureLayer

#Region "Column Names"
    ''' <summary>
    ''' Name of the grayed-out column that holds each feature's point count, written by
    ''' ResetFeatureAttributes.
    ''' </summary>
    Const sCount As String = "Count"
#End Region

    Private _UsesPointSymbol As Boolean = True
    Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        AddAttributeColumn(sCount, GetType(Integer), _featureColumnGroup,
                           DataColumnViewState.GrayedOut)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim options As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        options.AddRange(RasMapperLib.Points.GetAvailablePlotOptions(SharedData.DebugMode))
        Return options
    End Function

    Default Public ReadOnly Property Item(index As Integer) As Points
        Get
            Return Me.Points(index)
        End Get
    End Property

    Public Function Points(fid As Integer) As Points
        ' A feature that is not a Points object yields NullPoints() instead of Nothing, so
        ' CreateQuadTree can read Count on every feature id without a null check.
        Dim pts As Points = TryCast(Me.Feature(fid), Points)
        If pts Is Nothing Then
            Return RasMapperLib.Points.NullPoints()
        Else
            Return pts
        End If
    End Function

    ''' <summary>
    ''' This is an empty overridable hook taking a plot, a graphics surface and a point set; this
    ''' class draws nothing in it, so any drawing comes from a derived layer.
    ''' </summary>
    Protected Overridable Sub RenderPointFiller(plot As Plot, g As Graphics, pts As Points)
    End Sub

    ''' <summary>
    ''' This cache is built on the first call to EnsureMultipointSpatialIndex and is reset to
    ''' Nothing whenever the feature table is cleared or a feature changes.
    ''' </summary>
    Private _spatialIndexMultipoint As SpatialIndex(Of Tuple(Of Integer, Integer))
    ''' <summary>
    ''' Creates a spatial index containing each point in each multipoint feature.
    ''' The value type of the index is a Tuple containing the feature index and point index.
    ''' </summary>
    Public Function EnsureMultipointSpatialIndex() As SpatialIndex(Of Tuple(Of Integer, Integer))
        If _spatialIndexMultipoint Is Nothing Then
            _spatialIndexMultipoint = SpatialIndex.GetMultipointSpatialIndex(Me.FeaturesOfType(Of Points).ToList)
        End If

        Return _spatialIndexMultipoint
    End Function
    Private _spatialIndexNew As Global.Utility.Spatial.QuadTree(Of Tuple(Of Integer, Integer))
    ''' <summary>
    ''' Creates a spatial index containing each point in each multipoint feature.
    ''' The value type of the index is a Tuple containing the feature index and point index.
    ''' </summary>
    Public Function EnsureQuadtree() As Global.Utility.Spatial.QuadTree(Of Tuple(Of Integer, Integer))
        If _spatialIndexNew Is Nothing Then CreateQuadTree()
        Return _spatialIndexNew
    End Function
    Private Sub CreateQuadTree()
        ' ComputeExtent runs first so that the quadtree's bounds match the current features; the
        ' tree's corners are the extent's lower-left (Left, Bottom) and upper-right (Right, Top).
        Me.ComputeExtent()
        Dim ext As Extent = Me.Extent

        _spatialIndexNew = New Global.Utility.Spatial.QuadTree(Of Tuple(Of Integer, Integer))(New Global.Utility.Spatial.Point(ext.Left, ext.Bottom), New Global.Utility.Spatial.Point(ext.Right, ext.Top), 1024, 100, 4096)
        ' The loop covers every feature id, so the tuple's first item can be passed straight back
        ' to Points(fid). For example, the fourth point of feature 2 is stored as (2, 3).
        For featureIndex As Integer = 0 To FeatureCount() - 1
            Dim pts As Points = Me.Points(featureIndex)
            For ptIndex As Integer = 0 To pts.Count - 1
                Dim pt As PointM = pts.PointM(ptIndex)
                Dim indexes As New Tuple(Of Integer, Integer)(featureIndex, ptIndex)
                _spatialIndexNew.Insert(pt.X, pt.Y, indexes)

            Next
        Next
    End Sub


    ''' <summary>
    ''' Both caches are cleared here and in OnFeatureChanged, so a later Ensure call rebuilds them
    ''' rather than returning an index built from old features.
    ''' </summary>
    Protected Overrides Sub OnFeatureTableCleared()
        MyBase.OnFeatureTableCleared()
        _spatialIndexMultipoint = Nothing
        _spatialIndexNew = Nothing
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        _spatialIndexMultipoint = Nothing
        _spatialIndexNew = Nothing
    End Sub

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Dim lst As New List(Of Type) From {
            GetType(Points)
        }
        Return lst
    End Function

    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        If Me.Points(fid) Is Nothing Then
            Me.FeatureRow(fid).Item(sCount) = 0
        Else
            Me.FeatureRow(fid).Item(sCount) = Me.Points(fid).Count
        End If
    End Sub

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        ' When editing is not allowed the editor is Nothing, so callers must check the result
        ' before using it.
        If Not AllowEditing Then Return Nothing

        Return New EditLayers.MultiPointFeatureEditor(Me)
    End Function

    ''' <summary>
    ''' Yields one entry per feature id in order, placeholders included, so each item's position
    ''' equals its feature id.
    ''' </summary>
    Public Iterator Function Points() As IEnumerable(Of Points)
        For featInd As Integer = 0 To Me.FeatureCount - 1
            Yield Me.Points(featInd)
        Next
    End Function

End Class
