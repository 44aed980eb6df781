' A named layer that draws nothing, reads and writes nothing to the HDF file, and cannot be
' edited, removed or renamed.
Imports H5Assist

Public Class GroupLayer
    Inherits Layer
    Implements IGeometryLayer

    Public Property SimpleFeatureTypeName As String = "Group"

    ''' <summary>
    ''' The editing, removal and renaming flags are private fields that nothing here sets, so each
    ''' stays False.
    ''' </summary>
    Private _AllowEditing As Boolean = False
    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property


    Private _AllowRemove As Boolean = False
    Public Overrides ReadOnly Property AllowRemove() As Boolean
        Get
            Return _AllowRemove
        End Get
    End Property

    Private _AllowNameToChange As Boolean = False
    Public Overrides ReadOnly Property AllowNameToChange() As Boolean
        Get
            Return _AllowNameToChange
        End Get
    End Property


    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    ''' <summary>
    ''' A group layer writes nothing to the geometry file, so it has no HDF group of its own.
    ''' </summary>
    Private ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The name comes from the caller, and no source file is passed to the base constructor.
    ''' </summary>
    Public Sub New(ByVal geometry As RASGeometry, lyrName As String)
        MyBase.New(lyrName)
        _Geometry = geometry
    End Sub
    Public Overrides Sub PlotLayer(plot As Plot, g As System.Drawing.Graphics)

    End Sub

    ''' <summary>
    ''' Loading and saving are empty, matching the Nothing group name above.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

    End Sub
    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

    End Sub

End Class
