' Manages a polygon layer of land-cover classification overrides that is stored in an HDF5
' geometry file. Each polygon carries a trimmed string in the "Classification" column.
' HDFLoadFeatureTable and HDFSaveFeatureTable read and write the polygons and that column under
' the group path built in the constructor. MergedClassification copies the classes of the current
' land-cover layer, adds the valid override names found on the features, and caches the result.
' The cache is cleared only by NotifyDataChanged, so callers must call it after editing attributes
' or swapping land cover.
Imports H5Assist
Imports Geospatial.Rasters.Classifications


Partial Public Interface IGeometryLayer
    ReadOnly Property HDFGroupName As String 'Typically = "Geometry/" + geoSubFolder'
End Interface
Public Class ClassificationOverrideLayer
    Inherits PolygonFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Serves as both the column key and its display name in LoadDefaultAttributeColumns, and as
    ''' the key read and written by GetClassification and SetClassification.
    ''' </summary>
    Public Const sClassification As String = "Classification"

    Private _HDFGroupName As String 'Must follow pattern of Geometry/LanduseOverrides/<folder name>
    ''' <summary>
    ''' Private, so outside code reaches the group path only through IGeometryLayer.
    ''' </summary>
    Private ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return _HDFGroupName
        End Get
    End Property

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property
    ''' <summary>
    ''' Nothing in this class assigns it, so CanRename stays False.
    ''' </summary>
    Private _CanRename As Boolean = False

    ''' <summary>
    ''' The land-cover layer is fetched through a delegate on each use, so LandCover and
    ''' MergedClassification follow whichever layer the delegate currently returns, which may be
    ''' Nothing.
    ''' </summary>
    Private _getLC As Func(Of LandCoverLayer)
    Public ReadOnly Property LandCover As LandCoverLayer
        Get
            Return _getLC.Invoke
        End Get
    End Property

    Private _mergedClassification As Classification
    Public ReadOnly Property MergedClassification As Classification
        Get
            'Combines Land Cover Base Classification with overrides
            If _mergedClassification IsNot Nothing Then
                Return _mergedClassification
            End If

            'Get Names of Unique Classification Values in the Data Table
            Dim overrideAttributeNames = GetValidClassificationNames.ToList

            ' With no land cover, the merged set starts empty and holds only the override names.
            Dim lc As LandCoverLayer = _getLC.Invoke
            If lc Is Nothing Then
                _mergedClassification = New Classification
            Else
                _mergedClassification = New Classification(lc.Classification.GetAllClassifications)
            End If

            ' Override names are added on top of the copied base classes, and the result stays
            ' cached until NotifyDataChanged sets the field back to Nothing.
            Classification.AddRangeAsAvailableIDs(_mergedClassification, overrideAttributeNames)
            Return _mergedClassification

        End Get
    End Property

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Sub New(geo As RASGeometry, lyrName As String, geoSubFolder As String, getLC As Func(Of LandCoverLayer))
        MyBase.New(lyrName, geo.SourceFilename)
        _Geometry = geo
        _getLC = getLC
        ' For example, geoSubFolder "LanduseOverrides/Parks" gives the group
        ' "Geometry/LanduseOverrides/Parks".
        _HDFGroupName = "Geometry/" + geoSubFolder
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Adds a free-range string column with no default value.
        AddManagedAttributeColumn(sClassification, sClassification, GetType(String), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        Dim xGeomPath As String = HDFGroupName
        If hr.ExistsAsGroup(xGeomPath) Then
            ' Polygons are read first and their orientation is normalised before the attributes
            ' are attached; if the group is missing, the layer is left unchanged.
            HDF5Storage.ReadPolyFeatures(Me, hr, xGeomPath + "/Polygon")
            EnsurePositivePolygonOrientations()
            Dim attributes As String = xGeomPath + "/Attributes"
            If hr.ExistsAsDataset(attributes) Then
                ReadManagedColumns(hr, attributes)
            End If
        End If

    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer removes its group rather than writing an empty one, so a later load finds
        ' nothing to read.
        If FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If

        ' Writes the same Polygon and Attributes sub-paths that HDFLoadFeatureTable reads back.
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName + "/Polygon")
        WriteManagedColumns(hw, HDFGroupName + "/Attributes")

    End Sub

#Region "Data Columns"

    ''' <summary>
    ''' Only defers to the base class, so feature edits do not invalidate the merged classification
    ''' cache.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

    End Sub
    Public Sub NotifyDataChanged()
        'landcover changed or feature attribute changed ... force refresh
        _mergedClassification = Nothing
    End Sub

    Private Function GetValidClassificationNames() As HashSet(Of String)
        Dim [set] As New HashSet(Of String)
        ' Names are already trimmed, so "Grass" and " Grass " count once, and names rejected by
        ' IsValidClassificationName are skipped.
        For i = 0 To FeatureCount() - 1
            Dim className As String = GetClassification(i)
            If LandCoverLayer.IsValidClassificationName(className) Then
                [set].Add(className)
            End If
        Next
        Return [set]
    End Function
    Public Sub SetClassification(fid As Integer, value As String)
        ' Value must not be Nothing, because Trim is called on it before storing.
        FeatureRow(fid).Item(sClassification) = value.Trim
    End Sub
    Public Function GetClassification(fid As Integer) As String
        ' Returns "" when the attribute is empty, because "" is passed as the fallback value.
        Return FeatureTable.GetString(fid, sClassification, "").Trim
    End Function


#End Region


End Class
