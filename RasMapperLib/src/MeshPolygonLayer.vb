''' <summary>
''' Base class for polygon layers that belong to a geometry. Each polygon's cell spacing, shift,
''' hexagon flag and default-name flag are kept in the feature table, and the polygons are read from
''' and written to the subclass's HDF group. Only the protected constructor that takes a RASGeometry
''' sets Geometry; the name-only constructor leaves it Nothing. The getters and setters find rows by
''' fid and columns by the constants declared here, so LoadDefaultAttributeColumns must have created
''' those columns first.
''' </summary>
Public MustInherit Class MeshPolygonLayer
    Inherits PolygonFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' These are column keys that callers share, and they differ from the display captions paired
    ''' with them in LoadDefaultAttributeColumns, such as "Spacing dx".
    ''' </summary>
    Public Const sCellSizeX As String = "Cell Size X"
    Public Const sCellSizeY As String = "Cell Size Y"
    Public Const sCellShiftX As String = "Cell Shift DX"
    Public Const sCellShiftY As String = "Cell Shift DY"
    Private Const sGenerateHexagon As String = "Generate as Hexagon"

    Private _Geometry As RASGeometry
    Public MustOverride ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return Me._Geometry
        End Get
    End Property

    Protected Sub New(ByVal lyrName As String, ByVal geometry As RASGeometry)
        MyBase.New(lyrName, geometry.SourceFilename)
        Me._Geometry = geometry
    End Sub

    Sub New(name As String)
        MyBase.New(name)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
        Dim cellSpacingGroup As New DataColumnGroup("Cell Spacing", True)
        AddManagedAttributeColumn(sCellSizeX, "Spacing dx", GetType(Single), cellSpacingGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sCellSizeY, "Spacing dy", GetType(Single), cellSpacingGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sCellShiftX, "Shift dx", GetType(Single), cellSpacingGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sCellShiftY, "Shift dy", GetType(Single), cellSpacingGroup, DataColumnViewState.FreeRange)
        ' Unlike the spacing columns above, the hexagon and default-name flags are added with
        ' AddAttributeColumn rather than AddManagedAttributeColumn, and the default-name flag is
        ' hidden from view.
        Me.AddAttributeColumn(sGenerateHexagon, GetType(Boolean), cellSpacingGroup, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
    End Sub

    Public Overridable Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' If the file has no group for this layer, the layer is left as it was and existing
        ' features are not cleared.
        If hr.ExistsAsGroup(Me.HDFGroupName) Then
            HDF5Storage.ReadPolyFeatures(Me, hr, Me.HDFGroupName & "/Polygon", False, False)
            EnsurePositivePolygonOrientations()
            Dim attPath = Me.HDFGroupName & "/Attributes"
            If hr.ExistsAsDataset(attPath) Then
                ReadManagedColumns(hr, attPath)
            End If
            ' This runs after ReadManagedColumns, so both flags end up False for every loaded
            ' polygon, whatever was read.
            For i = 0 To Me.FeatureCount - 1
                'Assume these are default names aren't saved in the HDF file
                Me.SetIsDefaultName(i, False)
                Me.SetGenerateAsHexagon(i, False)
            Next
        End If
    End Sub

    Public Overridable Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer removes its group, so a later load finds no group instead of stale
        ' polygons.
        If Me.FeatureCount = 0 Then
            hw.Delete(Me.HDFGroupName)
            Return
        End If
        hw.CreateGroup(Me.HDFGroupName)

        HDF5Storage.WritePolygonFeatures(Me, hw, Me.HDFGroupName & "/Polygon")
        WriteManagedColumns(hw, Me.HDFGroupName & "/Attributes")
    End Sub

    ''' <summary>
    ''' Works like HDFSaveFeatureTable but writes only the Polygon dataset and no Attributes.
    ''' </summary>
    Public Sub HDFSaveFeatureTable_503(hw As H5Assist.H5Writer)
        If Me.FeatureCount = 0 Then
            hw.Delete(Me.HDFGroupName)
            Return
        End If
        hw.CreateGroup(Me.HDFGroupName)

        HDF5Storage.WritePolygonFeatures(Me, hw, Me.HDFGroupName & "/Polygon")
    End Sub

    Public Function GetCellSize(ByVal fid As Integer) As Single
        ' Only the X spacing is returned, and NaN is the fallback passed for a missing value;
        ' because NaN never equals itself, callers must test it with Single.IsNaN.
        Return Me.FeatureTable.GetSingle(fid, sCellSizeX, Single.NaN)
    End Function

    ''' <summary>
    ''' Writes one size into both X and Y, which gives square spacing; SetCellSize2D sets unequal
    ''' values.
    ''' </summary>
    Public Sub SetCellSize(ByVal fid As Integer, ByVal cellSize As Single)
        Me.FeatureRow(fid).Item(sCellSizeX) = cellSize
        Me.FeatureRow(fid).Item(sCellSizeY) = cellSize
    End Sub

    Public Function GetCellSize2D(ByVal fid As Integer) As Point2D
        Return New Point2D(Me.FeatureTable.GetSingle(fid, sCellSizeX, Single.NaN),
                           Me.FeatureTable.GetSingle(fid, sCellSizeY, Single.NaN))
    End Function

    Public Sub SetCellSize2D(ByVal fid As Integer, ByVal cellSizeX As Single, ByVal cellSizeY As Single)
        Me.FeatureRow(fid).Item(sCellSizeX) = cellSizeX
        Me.FeatureRow(fid).Item(sCellSizeY) = cellSizeY
    End Sub

    Public Function GetGenerateAsHexagon(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, sGenerateHexagon)
    End Function

    Public Sub SetGenerateAsHexagon(fid As Integer, value As Boolean)
        Me.FeatureRow(fid).Item(sGenerateHexagon) = value
    End Sub

    Public Function GetIsDefaultName(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, sIsDefaultName)
    End Function

    Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
        Me.FeatureRow(fid).Item(sIsDefaultName) = value
    End Sub
End Class
