Imports H5Assist

''' <summary>
''' This is a fixed "Manning's N" grouping layer. It draws nothing and its load and save do nothing,
''' so it stores nothing in the geometry file.
''' </summary>
Public Class ManningsGroupLayer
    Inherits Layer
    Implements IGeometryLayer


    ''' <summary>
    ''' This layer is always read-only.
    ''' </summary>
    Public ReadOnly Overrides Property AllowEditing As Boolean
        Get
            Return False
        End Get
    End Property

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    ''' <summary>
    ''' This group layer writes nothing to the geometry file, so it has no HDF group of its own.
    ''' </summary>
    Private ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return Nothing
        End Get
    End Property

    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Manning's N", geometry.SourceFilename)
        _Geometry = geometry
    End Sub
    ''' <summary>
    ''' Virtual group layer doesn't draw anything!
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As System.Drawing.Graphics)

    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    End Sub
    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    End Sub

End Class
