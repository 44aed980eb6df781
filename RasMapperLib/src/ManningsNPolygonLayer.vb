' Models a polygon layer whose features are regions carrying a Manning's n value, a name and a
' hidden flag telling whether that name was generated. LoadDefaultAttributeColumns adds the three
' columns that the getters and setters read and write by feature index (fid), which is also the
' row index in FeatureTable. Adding a feature triggers OnFeatureChanged, which gives the new row a
' unique name and sets the flag. Any later SetFeatureName clears the flag. Rasterize turns the
' polygons into a per-cell array of feature indices.
Imports RasMapperLib.Utility
Imports RasMapperLib.EditLayers

Public Class ManningsNPolygonLayer
    Inherits PolygonFeatureLayer

    Public Sub New()
        MyBase.New("Mannings N Polygons")
        SimpleFeatureTypeName = "Manning's Region"
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
        SimpleFeatureTypeName = "Manning's Region"
    End Sub

    Public Sub New(lyrName As String, srcFilename As String)
        MyBase.New(lyrName, srcFilename)
        SimpleFeatureTypeName = "Manning's Region"
    End Sub

    Public Sub New(overrideDT As DataTable)
        MyBase.New("Mannings N Polygons")
        SimpleFeatureTypeName = "Manning's Region"
        ' The table is copied, so later edits to this layer's rows do not reach the caller's
        ' DataTable, and edits to the caller's table do not reach this layer.
        OverrideFeatureTable(overrideDT.Copy)
    End Sub

    Public Overrides Function Clone() As Object
        'Shallow copy + FeatureTable deep copy
        Dim clnLayer As New ManningsNPolygonLayer(FeatureTable)
        ' The constructor has already copied the table. Each editable feature is then replaced by
        ' the result of its Save; features that are not IEditableFeature get no SetFeature call
        ' here.
        For fid As Integer = 0 To FeatureCount - 1
            Dim feat = Me.Feature(fid)
            If (TypeOf feat Is IEditableFeature) Then
                clnLayer.SetFeature(fid, DirectCast(feat, IEditableFeature)?.Save)
            End If
        Next
        Return clnLayer
    End Function

    Public Overrides Property SimpleFeatureTypeName As String

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Mannings N Polygons"
        End Get
    End Property

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddAttributeColumn("Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
        AddAttributeColumn(sManningsN, GetType(Single), Nothing, DataColumnViewState.FreeRange)
        AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
    End Sub

    Public Function GetManningNValue(fid As Integer) As Single
        ' Single.NaN is passed as the fallback, so callers should read NaN as "no n value".
        Return DataTableExtensions.GetSingle(FeatureTable(), fid, sManningsN, Single.NaN)
    End Function

    Public Sub SetManningNValue(fid As Integer, nVal As Single)
        ' Negative values are dropped silently. Zero is stored, and so is NaN, because NaN < 0 is
        ' False.
        If (nVal < 0) Then Return
        FeatureRow(fid)(sManningsN) = nVal
    End Sub

    Public Function Rasterize(raster As RasterM) As Integer()
        ' There is one entry per cell (CellMaxIndex + 1), and -1 marks a cell that no region
        ' covers.
        Dim zoneRaster(raster.CellMaxIndex) As Integer
        Math.ArraySetAll(zoneRaster, -1)
        Dim rasterizer As New RasterizePolygon(raster)
        For fid As Integer = 0 To FeatureTable.Rows.Count - 1
            Dim fidAsVal As Integer = fid
            Dim p = Me.Polygon(fid)
            ' Polygons are processed in fid order, so where regions overlap, the cell keeps the
            ' highest fid that covers it.
            rasterizer.ComputeCells(p, Sub(n) zoneRaster(n) = fidAsVal)
        Next
        Return zoneRaster
    End Function

    Public Function RegionNames() As String()
        Dim cnt = FeatureCount()
        ' Returns Nothing, not an empty array, when there are no features or no Name column.
        If (cnt = 0) Then Return Nothing
        Dim dt = FeatureTable()
        Dim namesOrdinal = dt.Columns.IndexOf("Name")
        If (namesOrdinal = -1) Then Return Nothing
        Dim names(cnt - 1) As String
        For cnt1 = 0 To cnt - 1
            ' A DBNull name comes out as an empty string.
            names(cnt1) = dt.Rows(cnt1).Item(namesOrdinal).ToString
        Next
        Return names
    End Function

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        For Each fIndex In args.FeatureIndicesChanged
            ' Only additions need work; deletions fall through unchanged.
            Select Case args.ChangeType
                Case FeatureChangedType.FeatureAdded
                    SetupNewManningRegion(fIndex)
                Case FeatureChangedType.FeatureDeleted
                    ' Nothing to do.
            End Select
        Next
    End Sub

    Private Sub SetupNewManningRegion(fID As Integer)
        SetUniqueFeatureName(fID)
        ' The flag is set after the generated name, so the name counts as default until something
        ' calls SetFeatureName.
        SetIsDefaultName(fID, True)
    End Sub

    Public Function GetIsDefaultName(fid As Integer) As Boolean
        Return DataTableExtensions.GetBoolean(FeatureTable(), fid, sIsDefaultName)
    End Function

    Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
        FeatureRow(fid)(sIsDefaultName) = value
    End Sub

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        ' Any explicit rename, even back to the generated text, marks the name as user-chosen.
        FeatureRow(fid)("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub

    ''' <summary>
    ''' The subclass also uses this column name and reads it back when building calibration columns.
    ''' </summary>
    Public Const sManningsN = "n_Value"

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        Return New ManningsNRegionOverridesEditor(Me, False)
    End Function

End Class
