' A TIN layer that shows the M surface of an interpolation surface without holding data of its
' own. Its geometry and source layer both come from the wrapped RASXSInterpolationSurface, and its
' HDF load and save do nothing.
Imports RasMapperLib.EditLayers
Imports H5Assist

Public Class InterpolationSurfaceMLayer
    Inherits TinFeatureLayer
    Implements IGeometryLayer
    Implements IVirtualFeatureLayer

    Public Overrides ReadOnly Property AllowEditing() As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property
    Private _AllowEditing As Boolean = False


    Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property
    ''' <summary>
    ''' Surface fill is on for this layer, and nothing here changes it.
    ''' </summary>
    Private _UsesSurfaceFill As Boolean = True





    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            ' The null-conditional means that with no surface the layer reports no geometry
            ' instead of throwing.
            Return _interpSurface?.Geometry
        End Get
    End Property

    Private _interpSurface As RASXSInterpolationSurface


    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Interpolation M"
        End Get
    End Property

    Private Shared ReadOnly InterpolationMDefaultValues() As Double = {-2, -1, 0, 1, 2}

    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _interpSurface
        End Get
    End Property

    ''' <summary>
    ''' Nothing is written for this layer; its values come from the interpolation surface's group.
    ''' </summary>
    Private ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return RASXSInterpolationSurface.HDFGroupName
        End Get
    End Property

    Public Sub New(ByVal xsSurface As RASXSInterpolationSurface)
        MyBase.New("Interpolation M")
        _interpSurface = xsSurface
        ' Turns on the M-surface plot option as soon as the layer is created.
        Me.SelectedPlotOptions("TIN Plot M Surface") = True
    End Sub

    ''' <summary>
    ''' Empty: the data is loaded and saved through the surface layer, not here.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    End Sub

End Class
