' Holds triangle features stored in an HDF5 file, with the geometry in a dataset under the
' /Triangles group and extra attribute columns under /Triangles/Attributes. Loading and saving go
' through HDF5Storage and the base class's managed-column helpers, and on save the group is tagged
' with the Triangle type or removed when the layer is empty. Typed accessors cast the stored
' features to Triangle for callers and for the triangle editor.
Imports Utility.DataStructures
Imports Utility.Extensions

Public Class TriangleFeatureLayer
    Inherits AffineFeatureLayer

    Public Const TriangleType As String = "Triangle"

    ''' <summary>
    ''' Overridable so a derived layer can store under another group; HDFDataset and the attributes
    ''' path both follow from it, giving "/Triangles/Triangles" by default.
    ''' </summary>
    Public Overridable Overloads ReadOnly Property HDFGroup As String = "/Triangles"
    Public Overridable Overloads ReadOnly Property HDFDataset As String
        Get
            Return HDFGroup & "/Triangles"
        End Get
    End Property
    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean = False
    Public Overrides ReadOnly Property UsesBrush As Boolean = True
    Public Overrides Property SimpleFeatureTypeName As String

    Public Sub New()
        MyBase.New("Triangle Layer")
        ' Every constructor sets the type name, which the save tags on the group.
        Me.SimpleFeatureTypeName = TriangleType
    End Sub
    Public Sub New(name As String)
        MyBase.New(name)
        Me.SimpleFeatureTypeName = TriangleType
    End Sub
    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
        Me.SimpleFeatureTypeName = TriangleType
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        If Not String.IsNullOrEmpty(Me.SourceFilename) AndAlso Me.SourceFileExists Then
            Try
                Using hr As New H5Assist.H5Reader(Me.SourceFilename)
                    ' A file without the group leaves the layer empty and sets no error message.
                    If Not hr.ExistsAsGroup(Me.HDFGroup) Then Return

                    HDF5Storage.ReadTriangleFeatures(Me, hr, Me.HDFDataset)

                    Dim attr_group As String = Me.HDFGroup & "/Attributes"
                    ' Extra columns are read only when that path exists as a dataset.
                    If hr.ExistsAsDataset(attr_group) Then
                        ReadManagedColumns(hr, attr_group)
                    End If
                End Using
            Catch ex As Exception
                Me.ErrorMessage = "Could not load layer: " & ex.Message
            End Try
        End If
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If Not IsFeatureTableLoaded() Then Return False
        If String.IsNullOrEmpty(Me.SourceFilename) Then Return False
        ' The file name is extended with ".hdf" when it does not already end with it.
        If Not Me.SourceFilename.RoughlyEndsWith(".hdf") Then
            Me.SourceFilename &= ".hdf"
        End If

        ' An empty layer with no file on disk counts as saved, and no file is created.
        If FeatureCount() = 0 AndAlso Not Me.SourceFileExists Then Return True

        Try
            Using h5 As New H5Assist.H5Writer(Me.SourceFilename)
                HDF5Storage.WriteTriangleFeatures(Me, h5, Me.HDFDataset)

                Dim attr_group As String = Me.HDFGroup & "/Attributes"
                Me.WriteManagedColumns(h5, attr_group)

                ' An emptied layer that had a file has its group deleted after writing; otherwise
                ' the group is tagged with XMLTypeAttr set to "Triangle".
                If FeatureCount() = 0 Then
                    h5.Delete(Me.HDFGroup)
                Else
                    h5.WriteAttribute(Of String)(Me.HDFGroup, XMLTypeAttr, TriangleType)
                End If
            End Using
        Catch ex As Exception
            Me.ErrorMessage = "Could not save layer: " & ex.Message
            Return False
        End Try

        Return True
    End Function

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim itemsList As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        Return itemsList
    End Function

    Default Public ReadOnly Property Item(index As Integer) As Triangle
        Get
            Return Me.Triangle(index)
        End Get
    End Property
    Public Function AddFeature(tri As Triangle) As DataRow
        Return MyBase.AddFeature(tri)
    End Function
    Public Function Triangle(fid As Integer) As Triangle
        ' CType throws if the stored feature is not a Triangle.
        Return CType(Me.Feature(fid), Triangle)
    End Function

    ''' <summary>
    ''' Yields triangles lazily; the upper bound is read once when enumeration starts.
    ''' </summary>
    Public Iterator Function Triangles() As IEnumerable(Of Triangle)
        For i As Integer = 0 To Me.FeatureCount - 1
            Yield Me.Triangle(i)
        Next
    End Function

    Public Function GetWidth(fid As Integer) As Double
        Return Me.Triangle(fid).Width
    End Function
    Public Function GetHeight(fid As Integer) As Double
        Return Me.Triangle(fid).Height
    End Function
    ''' <summary>
    ''' Triangle is the one feature type this layer accepts.
    ''' </summary>
    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return {GetType(Triangle)}.ToList
    End Function
    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.TriangleFeatureEditor(Me)
    End Function
End Class
