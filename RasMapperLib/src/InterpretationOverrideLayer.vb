' Keeps polygon regions that override land cover interpretation parameters, each region holding
' its own ParameterSet, alongside a layer-wide set of base overrides keyed by land cover class.
' The land cover layer is fetched through the delegate given to the constructor, so its class
' names and parameters are read at use time. The base overrides are merged over its parameters,
' and its class names become the columns written to file. Loading from HDF5 reads polygons,
' managed attributes, base overrides and then one dataset per variable, in that order. Saving
' writes base overrides first, then polygons, attributes and the variable datasets, with -9999
' marking values that are absent. Hashing covers the base set and every feature's table.
Imports H5Assist
Imports Geospatial.GDALAssist
Imports RasMapperLib.Utilities
Imports System.ComponentModel
Imports Geospatial.Meshing
Imports Geospatial.GDALAssist.Vectors
Imports System.Data.SQLite
Imports RasMapperLib.Layers
Imports Geospatial.Rasters.Classifications
Imports Utility.Extensions

Public Class InterpretationOverrideLayer
    Inherits PolygonFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Name of the string field holding land cover class names in the base override dataset; on
    ''' load it is matched with RoughlyEquals rather than exact comparison.
    ''' </summary>
    Private Const LCColumnName As String = "Land Cover Name"
    Private Const sParameterTable As String = "Parameter Table"

    Public Event OnDataChanged()

    ''' <summary>
    ''' Layer-wide overrides, one Parameter per variable with values keyed by land cover name. The
    ''' constructor and the loader never leave it Nothing; when it is empty, the first added feature
    ''' seeds it with the land cover variable names.
    ''' </summary>
    Friend _baseVariableOverrides As ParameterSet

    ''' <summary>
    ''' Never Nothing after construction, because the constructor substitutes an empty list when
    ''' none is given.
    ''' </summary>
    Public IgnoreParams As List(Of String)

    Public Overrides Property FeaturesRequireUniqueNames As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public ReadOnly Property BaseInterpretationMergedWithLC As ParameterSet
        Get
            Dim lc = ClassificationLayer
            ' With no land cover layer there is nothing to merge onto, so callers such as the save
            ' routine must handle Nothing.
            If lc Is Nothing Then Return Nothing
            Return lc.Parameters.OverrideWith(_baseVariableOverrides)
        End Get
    End Property

    Private ReadOnly HDFGroupName As String

    Public ReadOnly Property BaseOverrideDataset As String
        Get
            Return HDFGroupName & "/Base Overrides"
        End Get
    End Property

    Public ReadOnly Property VariableFolder As String
        Get
            Return HDFGroupName & "/Variables"
        End Get
    End Property

    ''' <summary>
    ''' Invoked on every ClassificationLayer access, so a land cover layer that appears or changes
    ''' after construction is picked up.
    ''' </summary>
    Private _getLC As Func(Of LandCoverLayer)

    Public ReadOnly Property ClassificationLayer As LandCoverLayer
        Get
            Return _getLC()
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public Overrides ReadOnly Property Extent As Extent
        Get
            Dim lc = ClassificationLayer
            Dim e = MyBase.Extent
            ' Falls back to whichever extent exists; the union is taken only when both are
            ' present.
            If (lc Is Nothing OrElse lc.Extent Is Nothing) Then Return e
            If e Is Nothing Then Return lc.Extent
            Return e.UnionXY(lc.Extent)
        End Get
    End Property

    Private ReadOnly Property HDFGroupName_1 As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Sub New(geo As RASGeometry, lyrName As String, geoSubFolder As String, getLC As Func(Of LandCoverLayer), Optional ignoreParams As List(Of String) = Nothing, Optional ByVal baseVariableOverrides As ParameterSet = Nothing)
        MyBase.New(lyrName, geo.SourceFilename)
        _Geometry = geo

        If ignoreParams Is Nothing Then
            ignoreParams = New List(Of String)
        End If

        Me.IgnoreParams = ignoreParams

        ' Every HDF path of this layer is built under this group; for example geoSubFolder "X"
        ' gives "Geometry/X/Variables" as the variable folder.
        HDFGroupName = "Geometry/" & geoSubFolder

        If baseVariableOverrides Is Nothing Then
            _baseVariableOverrides = New ParameterSet
        Else
            _baseVariableOverrides = baseVariableOverrides
        End If

        _getLC = getLC
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            ' Seeding happens before the tables are built, so MakeNewVariableList has variable
            ' names to copy even for the very first polygon.
            If _baseVariableOverrides.Count = 0 AndAlso Me.ClassificationLayer IsNot Nothing Then
                _baseVariableOverrides = LandCoverLayer.CopyVariableNamesFromParameterSet((Me.ClassificationLayer.Parameters))
            End If

            ' Each added feature gets its own fresh table and then a unique name flagged as a
            ' default name.
            For Each fID In args.FeatureIndicesChanged
                SetParameterTable(fID, MakeNewVariableList)
                SetupNewPolygon(fID)
            Next
        End If

        ' Raised for every change type, not only for additions.
        DataChanged()
    End Sub

    Private Sub SetupNewPolygon(fID As Integer)
        SetUniqueFeatureName(fID)
        SetIsDefaultName(fID, True)
    End Sub

    Friend Sub DataChanged()
        RaiseEvent OnDataChanged()
    End Sub

    ''' <summary>
    ''' Copies only the variable names, so a new polygon starts with one empty Parameter per base
    ''' variable and no override values.
    ''' </summary>
    Private Function MakeNewVariableList() As ParameterSet
        Dim _variableOverrides = New ParameterSet
        For i As Integer = 0 To _baseVariableOverrides.Count - 1
            _variableOverrides.Add(New Parameter(_baseVariableOverrides(i).VariableName))
        Next
        Return _variableOverrides
    End Function

    Public Function GetOverridePolygonMap() As List(Of ParameterizedPolygon)
        Dim pps As New List(Of ParameterizedPolygon)
        For fid As Integer = 0 To Me.FeatureCount - 1
            ' List position equals feature ID, because features are visited in ID order.
            pps.Add(New ParameterizedPolygon(Me.Polygon(fid).Convert, GetParameterTable(fid)))
        Next
        Return pps
    End Function

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddAttributeColumn(sParameterTable, GetType(ParameterSet), Nothing, DataColumnViewState.FreeRange)
        AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)

    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' Without the group nothing is read, and the features and base overrides already held are
        ' left unchanged.
        If Not hr.ExistsAsGroup(HDFGroupName) Then
            Return
        End If

        HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polygon", False, False)
        EnsurePositivePolygonOrientations()

        Dim sAttrGroup As String = HDFGroupName & "/Attributes"
        If hr.ExistsAsDataset(sAttrGroup) Then
            ReadManagedColumns(hr, sAttrGroup)
        End If

        ' The base dataset holds one row per land cover class: the class name field plus one
        ' Single field per variable. Rows "Forest" and "Grass" with n = 0.1 and -9999 yield
        ' Parameter "n" overriding only Forest with 0.1.
        If hr.ExistsAsDataset(BaseOverrideDataset) Then
            Dim lcNames As New List(Of String)
            Dim valuesByVarName As New Dictionary(Of String, Single())
            Dim s As Dictionary(Of H5Assist.Identifiers.CompoundFieldDefinition, Array) = hr.ReadCompoundElements(BaseOverrideDataset)

            For Each e In s
                If e.Key.Name.RoughlyEquals(LCColumnName) Then
                    lcNames.AddRange(TryCast(e.Value, String()))
                Else
                    valuesByVarName.Add(e.Key.Name, TryCast(e.Value, Single()))
                End If
            Next

            ' Replaces any earlier base overrides; if no class names were read, the result is an
            ' empty set.
            _baseVariableOverrides = New ParameterSet
            If lcNames IsNot Nothing AndAlso lcNames.Count > 0 Then
                For Each kvp In valuesByVarName
                    Dim p As New Parameter(kvp.Key)
                    For i As Integer = 0 To lcNames.Count - 1
                        Dim lcName As String = lcNames(i)
                        Dim v As Single = kvp.Value(i)
                        If Not v = -9999.0F Then
                            p.AddOverride(lcName, v)
                        End If
                    Next
                    _baseVariableOverrides.Add(p)
                Next
            End If
        End If

        ' Every feature gets an empty table before the variable datasets are read, so features
        ' have a table even when no variable folder exists.
        For fid As Integer = 0 To FeatureCount() - 1
            SetParameterTable(fid, New ParameterSet)
        Next

        Dim sVarGroup As String = VariableFolder
        If hr.ExistsAsGroup(sVarGroup) Then
            ' Each dataset is one variable; its fields are land cover names, and each field holds
            ' one value per feature, indexed by feature ID.
            For Each sVar In hr.GetDatasetNames(sVarGroup)
                Dim d As New Dictionary(Of String, Single())
                Dim sPath As String = sVarGroup & "/" & sVar

                Dim s As Dictionary(Of H5Assist.Identifiers.CompoundFieldDefinition, Array) = hr.ReadCompoundElements(sPath)
                For Each e In s
                    Dim name As String = e.Key.Name
                    Dim v As Single() = TryCast(e.Value, Single())
                    ' A field whose length differs from the feature count cannot be indexed by
                    ' feature ID, so it is dropped.
                    If Not String.IsNullOrEmpty(name) AndAlso v IsNot Nothing AndAlso v.Length = FeatureCount() Then
                        d(name) = v
                    End If
                Next

                For fid = 0 To FeatureCount() - 1
                    Dim t = GetParameterTable(fid)
                    Dim p As New Parameter(sVar)
                    For Each kvp In d
                        Dim vName As String = kvp.Key
                        Dim value As Single = kvp.Value(fid)
                        If Not IsVariableNoData(value) Then
                            p.AddOverride(vName, value)
                        End If
                    Next
                    ' The Parameter is added for every feature even when all its values are
                    ' no-data, so each table lists every variable stored in the file.
                    t.Add(p)
                Next
            Next
        End If
    End Sub

    Private Shared Function IsVariableNoData(value As Single) As Boolean
        Return value = -9999.0F
    End Function

    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' Base overrides are written even when the layer has no features.
        WriteBaseOverrides(hw)

        ' With no features, the polygon, attribute and variable data are removed rather than
        ' written empty.
        If FeatureCount() = 0 Then
            HDF5Storage.DeletePolyDataset(hw, HDFGroupName & "/Polygon")
            hw.Delete(HDFGroupName & "/Attributes")
            hw.Delete(VariableFolder)
            Return
        End If

        hw.CreateGroup(HDFGroupName)

        HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName & "/Polygon")

        WriteManagedColumns(hw, HDFGroupName & "/Attributes")

        ' The class names become the fields of every variable dataset; with no land cover layer
        ' the list is empty and each row has no fields.
        Dim mappedLC As List(Of String) = GetMappedLandCoverNames()

        ' Deleting and recreating the folder keeps variables that are no longer present from
        ' leaving stale datasets behind.
        hw.Delete(VariableFolder)
        hw.CreateGroup(VariableFolder)

        Dim ctd As New H5Assist.Identifiers.CompoundTypeDefinition
        For i As Integer = 0 To mappedLC.Count - 1
            ctd.AddField(Of Single)(mappedLC(i))
        Next

        ' Variables are taken from the merged land cover set, not from the feature tables, so a
        ' variable found only in a feature table is not written.
        For Each v As Parameter In If(Me.BaseInterpretationMergedWithLC, New ParameterSet)
            Dim varname As String = v.VariableName
            Dim sPath As String = VariableFolder & "/" & varname
            hw.Create1DCompoundDataset(sPath, 100, ctd)
            ' One row per feature in ID order, matching how the loader indexes each field by
            ' feature ID.
            For fid = 0 To FeatureCount() - 1
                Dim t As ParameterSet = GetParameterTable(fid)
                ' Lookup ignores case, so "Mannings n" and "mannings N" match the same variable.
                Dim Parameter As Parameter = t.FirstOrDefault(Function(subv) subv.VariableName.Equals(varname, StringComparison.OrdinalIgnoreCase))
                Dim v0(mappedLC.Count - 1) As Object
                If Parameter Is Nothing Then
                    For i As Integer = 0 To mappedLC.Count - 1
                        v0(i) = -9999.0F
                    Next
                Else
                    For i As Integer = 0 To mappedLC.Count - 1
                        Dim temp As Single
                        If Parameter.Values.TryGetValue(mappedLC(i), temp) Then
                            v0(i) = temp
                        Else
                            v0(i) = -9999.0F
                        End If
                    Next
                End If
                hw.AddCompoundElement(sPath, v0)
            Next
        Next
    End Sub

    Private Function GetMappedLandCoverNames() As List(Of String)
        Dim rv As New List(Of String)
        Dim lc = ClassificationLayer
        If lc Is Nothing Then Return rv

        rv.AddRange(lc.Classification.Classes)
        Return rv
    End Function

    Private Sub WriteBaseOverrides(hw As H5Writer)
        ' Deleting first means that an empty base set, or a missing or classless land cover layer,
        ' leaves no base dataset in the file.
        hw.Delete(BaseOverrideDataset)
        If _baseVariableOverrides.Count > 0 Then
            Dim ctd As New H5Assist.Identifiers.CompoundTypeDefinition

            Dim mappedLC As List(Of String) = GetMappedLandCoverNames()
            If mappedLC.Count = 0 Then Return

            ' The string field is sized to the longest class name, so no name is cut short.
            ctd.AddStringField(LCColumnName, mappedLC.Max(Function(vn) vn.Length))

            For Each v As Parameter In _baseVariableOverrides
                ctd.AddField(Of Single)(v.VariableName)
            Next

            hw.Create1DCompoundDataset(BaseOverrideDataset, 100, ctd)
            For i As Integer = 0 To mappedLC.Count - 1
                ' Count + 1 slots: slot 0 holds the class name and slot j holds variable j - 1.
                ' With 3 variables the indexes run from 0 to 3.
                Dim v0(_baseVariableOverrides.Count) As Object
                Dim lc As String = mappedLC(i)
                v0(0) = lc
                For j As Integer = 1 To _baseVariableOverrides.Count
                    Dim temp As Single
                    If _baseVariableOverrides(j - 1).Values.TryGetValue(lc, temp) Then
                        v0(j) = temp
                    Else
                        v0(j) = -9999.0F
                    End If
                Next
                hw.AddCompoundElement(BaseOverrideDataset, v0)
            Next
        End If
    End Sub

    Private Sub ExperimentalSave3D(hw As H5Writer, folder As String)
        hw.CreateGroup(folder)

        Dim lc0 = Me.ClassificationLayer
        Dim lc = ClassificationLayer
        If lc0 Is Nothing OrElse lc Is Nothing Then Return

        For Each v0 As Parameter In _baseVariableOverrides
            Dim varPath = folder & "/" & v0.VariableName
            Dim vals(FeatureCount() - 1, lc0.Count - 1, lc.Count - 1) As Single
            For i As Integer = 0 To FeatureCount() - 1
                For j As Integer = 0 To lc0.Count - 1
                    For k As Integer = 0 To lc.Count - 1
                        vals(i, j, k) = i * 1000 + j * 10 + k * 0.1F
                    Next
                Next
            Next
            hw.WriteArray(varPath, vals)
        Next
    End Sub

    Public Overrides Sub MD5HashAppend(hash As Utility.Hash)
        MyBase.MD5HashAppend(hash)

        ' The base overrides are hashed first, then each feature table in feature ID order.
        HashAppend(hash, _baseVariableOverrides)

        For fid As Integer = 0 To FeatureCount() - 1
            Dim t As ParameterSet = GetParameterTable(fid)
            HashAppend(hash, t)
        Next
    End Sub

    Private Shared Sub HashAppend(hash As Utility.Hash, vars As ParameterSet)
        If vars Is Nothing Then Return
        For i As Integer = 0 To vars.Count - 1
            Dim v As Parameter = vars(i)
            hash.Add(v.VariableName)
            ' Values are sorted by land cover name so the hash does not depend on the order in
            ' which overrides were added.
            For Each kvp In v.Values.OrderBy(Function(kk) kk.Key)
                hash.Add(kvp.Key)
                hash.Add(Of Single)({kvp.Value})
            Next
        Next
    End Sub

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.RegionsOverridesEditor(Me)
    End Function

    Public Sub SetParameterTable(fid As Integer, value As ParameterSet)
        FeatureRow(fid).Item(sParameterTable) = value
    End Sub

    Public Function GetParameterTable(fid As Integer) As ParameterSet
        ' Gives Nothing when the cell does not hold a ParameterSet.
        Return TryCast(FeatureRow(fid).Item(sParameterTable), ParameterSet)
    End Function

    Public Function GetIsDefaultName(fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sIsDefaultName)
    End Function

    Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
        FeatureRow(fid).Item(sIsDefaultName) = value
    End Sub
End Class
