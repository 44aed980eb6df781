''' <summary>
''' Gives a virtual feature layer the geometry-layer interface by casting SourceLayer to
''' IGeometryLayer and forwarding the geometry, the HDF group name and the feature-table load and
''' save to it. The source must be both an IGeometryLayer and a FeatureLayer, because the base
''' constructor receives it as a FeatureLayer.
''' </summary>
Public Class VirtualGeometryFeatureLayer
    Inherits VirtualFeatureLayer
    Implements IGeometryLayer

    Public Sub New(sourceLayer As IGeometryLayer, countAttributeName As String, Optional featureRowFilter As Predicate(Of DataRow) = Nothing)
        MyBase.New(sourceLayer, countAttributeName, featureRowFilter)

    End Sub
    Public Overloads ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return DirectCast(SourceLayer, IGeometryLayer).Geometry
        End Get
    End Property

    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return DirectCast(SourceLayer, IGeometryLayer).HDFGroupName
        End Get
    End Property

    Public Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        DirectCast(SourceLayer, IGeometryLayer).HDFLoadFeatureTable(hr)
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        DirectCast(SourceLayer, IGeometryLayer).HDFSaveFeatureTable(hw)
    End Sub
End Class
